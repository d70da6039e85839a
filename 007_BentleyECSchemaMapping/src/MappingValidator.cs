/*
 * Checks every class map of a schema map against a database structure and reports references to
 * databases, tables or columns that do not exist. ValidateClassMap first requires the class's
 * database, then checks every table name the map uses, and only when all tables exist goes on to
 * check column names. The second step indexes tables by name, so it needs the first step to have
 * passed. The per-class fields m_cMapDb and m_cMapErrors are set by ValidateClassMap and read by
 * the private helpers, so those helpers work only during that call. Each problem becomes a
 * ValidationResult whose level (Database, Table or Column) depends on which constructor built it.
 */
using System;
using System.Globalization;
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SchemaMapping
{
    /// <summary>
    /// This class validates mapping for errors (e.g., references to non-existing databases, tables, columns)
    /// </summary>
    [CLSCompliant(false)]
    public class MappingValidator
    {
        private readonly DatabaseCollection m_databases;
        private readonly ECSchemaMap m_schemaMap;

        // temporary variables - for one class
        private Database m_cMapDb;
        /// <summary>
        /// Replaced with a new list at the start of each ValidateClassMap call and returned itself.
        /// Because both per-class fields are overwritten, calls on one instance must not overlap.
        /// </summary>
        private List<ValidationResult> m_cMapErrors;

        public MappingValidator(DatabaseCollection databases, ECSchemaMap schemaMap)
        {
            m_databases = databases;
            m_schemaMap = schemaMap;
        }

        #region public members

        public DatabaseCollection Databases
        {
            get { return m_databases; }
        }

        public ECSchemaMap SchemaMap
        {
            get { return m_schemaMap; }
        }
    
        /// <summary>
        /// Validates the whole schema map
        /// Fills up the dictionary with only erroneous class names and error descriptions
        /// </summary>
        /// <returns>The map, where the key is a name of erroneous class, value - collection of errors</returns>
        public Dictionary<string, List<ValidationResult>> ValidateMapping()
        {
            // Only classes with at least one error get an entry, so an empty dictionary means the
            // whole map is valid. The key is the class map's FullName, and Add throws if two class
            // maps share one.
            Dictionary<string, List<ValidationResult>> errorMap = new Dictionary<string, List<ValidationResult>>();
            foreach (ECClassMap cMap in m_schemaMap.ClassMaps)
            {
                List<ValidationResult> errors = ValidateClassMap(cMap);
                if (errors.Count > 0)
                    errorMap.Add(cMap.FullName, errors);
            }
            return errorMap;
        }

        /// <summary>
        /// Validates a class map for errors.
        /// If a critical error is found (missing database), returns the list with only one error; otherwise, returns a list of all the errors.
        /// </summary>
        /// <param name="classMap">Class map to validate</param>
        /// <returns>List of errors found</returns>
        public List<ValidationResult> ValidateClassMap(ECClassMap classMap)
        {
            // A fresh list per class keeps errors from an earlier class out of this class's
            // result.
            m_cMapErrors = new List<ValidationResult>();
            string dbName = classMap.DatabaseName;
            // A missing database is fatal: no table or column can be looked up without it, so
            // exactly one Database-level error is returned.
            if (dbName != null && ! m_databases.Contains(dbName))
            {
                m_cMapErrors.Add(new ValidationResult(classMap, LocalizedStrings.Database, dbName));
                return m_cMapErrors;
            }
            // Set before any helper runs; ValidateTable and ValidateColumn read their table lists
            // from it.
            m_cMapDb = m_databases[dbName];

            #region First step - validation of table names

            if (classMap.Tables != null)
            {
                foreach (string table in classMap.Tables)
                {
                    if (!m_cMapDb.Tables.Contains(table))
                    {
                        m_cMapErrors.Add(new ValidationResult(classMap, LocalizedStrings.Tables, dbName, table));
                    }
                }
            }
            // The instance ID is checked only when it is not Empty, so a map without an ID adds no
            // error here.
            if (!classMap.Instance.ID.Empty)
                ValidateTable(classMap.Instance.ID.Columns, LocalizedStrings.InstanceID, classMap.Instance.ID);
            if (classMap.ConstantColumns != null)
                ValidateTable(classMap.ConstantColumns.Values, LocalizedStrings.ClassSpecificationColumns, classMap.ConstantColumns);
            if (classMap.SelectStatement != null && classMap.SelectStatement.InnerJoins != null)
            {
                // Unlike ValidateTable, every missing join end is recorded with no early stop, so
                // one join can add two errors.
                foreach (InnerJoinElement join in classMap.SelectStatement.InnerJoins)
                {
                    string t1 = join.First.TableName, t2 = join.Second.TableName;
                    if (!m_cMapDb.Tables.Contains(t1))
                    {
                        m_cMapErrors.Add(new ValidationResult(classMap.SelectStatement, LocalizedStrings.Joins, dbName, t1));
                    }
                    if (!m_cMapDb.Tables.Contains(t2))
                    {
                        m_cMapErrors.Add(new ValidationResult(classMap.SelectStatement, LocalizedStrings.Joins, dbName, t2));
                    }
                }
            }
            if (classMap.XData != null && classMap.XData.FetchMode == XDataSupportTypes.SELECTED_ONLY)
                ValidateTable(classMap.XData.SelectedColumns, LocalizedStrings.ExtendedData, classMap.XData);
            if (classMap.InsertStatement != null)
            {
                if (classMap.InsertStatement.PrimaryKeyGenerators != null)
                {
                    foreach (string primaryKeyGeneratorTable in classMap.InsertStatement.PrimaryKeyGenerators.Keys)
                    {
                        if (!m_cMapDb.Tables.Contains(primaryKeyGeneratorTable))
                        {
                            m_cMapErrors.Add(new ValidationResult(classMap.InsertStatement, LocalizedStrings.PrimaryKeyGenerators, dbName, primaryKeyGeneratorTable));
                        }
                    }
                }
                if (classMap.InsertStatement.ObligatoryDefaultValues != null)
                    ValidateTable(classMap.InsertStatement.ObligatoryDefaultValues.Values, LocalizedStrings.ObligatoryColumns, classMap.InsertStatement.ObligatoryDefaultValues);
            }
            if (classMap.PropertyMaps != null)
            {
                foreach (ECPropertyMap propMap in classMap.PropertyMaps)
                {
                    // First checks that the property's tables exist in the database. The loop
                    // below also requires each column's table to be listed in the class's own
                    // Tables, because a table can exist in the database yet not belong to this
                    // class.
                    ValidateTable(propMap.Columns, LocalizedStrings.Property + propMap.ECPropertyName, propMap);
                    foreach (TableColumn col in propMap)
                    {
                        // One error is added per offending column, so the same table can be
                        // reported more than once for one property.
                        if (!classMap.Tables.Contains(col.TableName))
                            m_cMapErrors.Add(new ValidationResult(propMap, LocalizedStrings.Tables, dbName, col.TableName));
                    }
                }
             }
            #endregion

            // The column checks index m_cMapDb.Tables[tableName], which needs every table to
            // exist, so any table error ends validation with table-level results only.
            if (m_cMapErrors.Count > 0)
                return m_cMapErrors;

            #region Second step - validation of column names

            if (! classMap.Instance.ID.Empty)
                ValidateColumn(classMap.Instance.ID.Columns, LocalizedStrings.InstanceID, classMap.Instance.ID);
            if (classMap.ConstantColumns != null)
                ValidateColumn(classMap.ConstantColumns.Values, LocalizedStrings.ClassSpecificationColumns, classMap.ConstantColumns);
            if (classMap.SelectStatement != null && classMap.SelectStatement.InnerJoins != null)
            {
                foreach (InnerJoinElement join in classMap.SelectStatement.InnerJoins)
                {
                    string c1 = join.First.ColumnName, c2 = join.Second.ColumnName;
                    string t1 = join.First.TableName, t2 = join.Second.TableName;
                    // The first step has already confirmed t1 and t2 exist, so indexing the table
                    // collection here finds them.
                    if (! m_cMapDb.Tables[t1].Columns.Contains(c1))
                    {
                        m_cMapErrors.Add(new ValidationResult(classMap.SelectStatement, LocalizedStrings.Joins, dbName, t1, c1));
                    }
                    if (! m_cMapDb.Tables[t2].Columns.Contains(c2))
                    {
                        m_cMapErrors.Add(new ValidationResult(classMap.SelectStatement, LocalizedStrings.Joins, dbName, t2, c2));
                    }
                }
            }
            if (classMap.XData != null && classMap.XData.FetchMode == XDataSupportTypes.SELECTED_ONLY)
                ValidateColumn(classMap.XData.SelectedColumns, LocalizedStrings.ExtendedData, classMap.XData);
            if (classMap.InsertStatement != null)
            {
                if (classMap.InsertStatement.ObligatoryDefaultValues != null)
                    ValidateColumn(classMap.InsertStatement.ObligatoryDefaultValues.Values, LocalizedStrings.ObligatoryColumns, classMap.InsertStatement.ObligatoryDefaultValues);
            }
            if (classMap.PropertyMaps != null)
            {
                foreach (ECPropertyMap propMap in classMap.PropertyMaps)
                {
                    ValidateColumn(propMap.Columns, LocalizedStrings.Property + propMap.ECPropertyName, propMap);
                }
            }
            #endregion

            return m_cMapErrors;
        }

        /// <summary>
        /// Stops at the first missing table in the collection, so each collection adds at most one
        /// error. For columns in missing tables T1 and then T2, only T1 is reported until it is
        /// fixed.
        /// </summary>
        private void ValidateTable(IEnumerable collection, string collectionType, Object brokenObject)
        {
            foreach (TableColumn tc in collection)
            {
                if (!m_cMapDb.Tables.Contains(tc.TableName))
                {
                    m_cMapErrors.Add(new ValidationResult(brokenObject, collectionType, m_cMapDb.Name, tc.TableName));
                    break;
                }
            }
        }

        /// <summary>
        /// Like ValidateTable, this reports only the first missing column per collection. It relies
        /// on the first step having confirmed every table exists.
        /// </summary>
        private void ValidateColumn(IEnumerable collection, string collectionType, Object brokenObject)
        {
            foreach (TableColumn tc in collection)
            {
                if (!m_cMapDb.Tables[tc.TableName].Columns.Contains(tc.ColumnName))
                {
                    m_cMapErrors.Add(new ValidationResult(brokenObject, collectionType, m_cMapDb.Name, tc.TableName, tc.ColumnName));
                    break;
                }
            }
        }
        #endregion
    }

    /// <summary>
    /// Validation error - contains an object affected by the error,
    /// name of database, table, column, and type of collection (local or SMCom.)
    /// </summary>
    public class ValidationResult
    {
        /// <summary>
        /// All fields are readonly and set only by one of the three constructors; the ones a
        /// constructor does not set stay null.
        /// </summary>
        private readonly string m_brokenObjectDescription;
        private readonly object m_brokenObject;
        private readonly string m_errorDescription;
        private readonly string m_databaseName;
        private readonly string m_tableName;
        private readonly string m_columnName;
        private readonly ErrorLevel m_errorLevel;

        public string BrokenObjectDescription
        {
            get { return m_brokenObjectDescription; }
        }

        public string Description
        {
            get { return m_errorDescription; }
        }

        public string DatabaseName
        {
            get { return m_databaseName; }
        }

        public string TableName
        {
            get { return m_tableName; }
        }

        public string ColumnName
        {
            get { return m_columnName; }
        }

        public object BrokenObject
        {
            get { return m_brokenObject; }
        }

        public ErrorLevel Level
        {
            get { return m_errorLevel; }
        }

        #region Constructors
        public ValidationResult(object brokenObject, string brokenObjectDescription, string databaseName)
        {
            // Database level: the table and column names stay null.
            m_errorLevel = ErrorLevel.Database;

            m_brokenObjectDescription = brokenObjectDescription;
            m_brokenObject = brokenObject;
            m_databaseName = databaseName;
            // The message text comes from a localized resource and is formatted with the invariant
            // culture; only the database name fills the placeholder.
            m_errorDescription = String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Database0IsNotPresentInTheDatabaseStructure, databaseName);
        }

        public ValidationResult(object brokenObject, string brokenObjectDescription, string databaseName, string tableName)
        {
            m_errorLevel = ErrorLevel.Table;

            m_brokenObjectDescription = brokenObjectDescription;
            m_brokenObject = brokenObject;
            m_databaseName = databaseName;
            m_tableName = tableName;
            // Placeholder order here is {0} table, {1} database.
            m_errorDescription = String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Table0IsNotPresentInTheDatabase1, tableName, databaseName);
        }

        public ValidationResult(object brokenObject, string brokenObjectDescription, string databaseName, string tableName, string columnName)
        {
            m_errorLevel = ErrorLevel.Column;

            m_brokenObjectDescription = brokenObjectDescription;
            m_brokenObject = brokenObject;
            m_databaseName = databaseName;
            m_tableName = tableName;
            m_columnName = columnName;
            // Here {0} is the column and {1} the table; the database name is stored but left out
            // of the message.
            m_errorDescription = String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Column0IsNotPresentInTheTable1, columnName, tableName);
        }
        #endregion
    }
}
