using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;
using Bentley.EC.DBStructure;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Provides methods to write instance to the database according to an ECMap.
    /// </summary>
    [CLSCompliantAttribute (false)]
    public class InstanceWriter : IInstanceWriter
    {
        //Members of the class
        /// <summary>The Class Map to use in the write operation.</summary>
        protected ECClassMap m_classMap;
        /// <summary>The <see cref="SQLAdapter"/> attached to the db.</summary>
        protected SQLAdapter m_sqlAdapter;
        /// <summary>The object responsible to generate operation statements.</summary>
        protected SQLStatementBuilder m_sqlBuilder;
        /// <summary>Represent the Db.</summary>
        protected Database m_database;
        /// <summary>We need it to call back some meta info</summary>
        protected SQLPersistenceProvider m_sqlPersistenceProvider;
        /// <summary>The Source Class Map to use in write operations that revolve around a relationship instance.</summary>
        protected ECClassMap m_sourceMap;
        /// <summary>The Target Class Map to use in write operations that revolve around a relationship instance.</summary>
        protected ECClassMap m_targetMap;

        /// <summary>
        /// Initializes a new instance of the <see cref="InstanceWriter" /> class.
        /// </summary>
        /// <param name="sqlPersistenceProvider">The SQL persistence provider.</param>
        /// <param name="classMap">The class map to use when writing.</param>
        /// <param name="sqlAdapter">The <see cref="SQLAdapter"/> attached to the db.</param>
        /// <param name="sqlBuilder">The object responsible to generate operation statements.</param>
        /// <param name="database">Represent the Db.</param>
        public InstanceWriter(SQLPersistenceProvider sqlPersistenceProvider, ECClassMap classMap, SQLAdapter sqlAdapter, SQLStatementBuilder sqlBuilder, Database database)
        {
            if (null == sqlPersistenceProvider)
                throw new ArgumentNullException("sqlPersistenceProvider");
            if (null == classMap)
                throw new ArgumentNullException("classMap");
            if (null == sqlAdapter)
                throw new ArgumentNullException("sqlAdapter");
            if (null == sqlBuilder)
                throw new ArgumentNullException("sqlBuilder");
            if (null == database)
                throw new ArgumentNullException("database");

            m_classMap = classMap;
            m_sqlAdapter = sqlAdapter;
            m_sqlBuilder = sqlBuilder;
            m_database = database;
            m_sqlPersistenceProvider = sqlPersistenceProvider;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="InstanceWriter" /> class.
        /// </summary>
        /// <param name="sqlPersistenceProvider">The SQL persistence provider.</param>
        /// <param name="classMap">The class map to use when writing.</param>
        /// <param name="sourceMap">The Source Class Map to use in write operations that revolve around a relationship instance.</param>
        /// <param name="targetMap">The Target Class Map to use in write operations that revolve around a relationship instance.</param>
        /// <param name="sqlAdapter">The <see cref="SQLAdapter"/> attached to the db.</param>
        /// <param name="sqlBuilder">The object responsible to generate operation statements.</param>
        /// <param name="database">Represent the Db.</param>
        public InstanceWriter(SQLPersistenceProvider sqlPersistenceProvider, ECRelationshipMap classMap, ECClassMap sourceMap, ECClassMap targetMap, SQLAdapter sqlAdapter, SQLStatementBuilder sqlBuilder, Database database)
            : this(sqlPersistenceProvider, (ECClassMap)classMap, sqlAdapter, sqlBuilder, database)
        {
            if (null == sourceMap)
                throw new ArgumentNullException("sourceMap");
            if (null == targetMap)
                throw new ArgumentNullException("targetMap");
            m_sourceMap = sourceMap;
            m_targetMap = targetMap;
        }
        #region IInstanceWriter Members

        /// <summary>Commits a new instance to their persistence storage.</summary>
        /// <param name="instance">The instance to commit.</param>
        /// <exception cref="SQLPersistenceProviderException">Any Error pertinent to the Cybule (EC to SQL).</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.InvalidQueryParametersException">Wrong input parameters to the method.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.SQLStatementBuilderException">Generic <see cref="SQLStatementBuilder"/> exception.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SchemaMapException">Invalid <see cref="ECClassMap"/>.</exception>
        public void InsertInstance(SQLInstance instance)
        {
            CommitInstance(instance, GetStatements(CommitOperationType.Insert));
        }

        /// <summary>Commits changes made to an existing instance to their persistent storage.</summary>
        /// <param name="instance">The instance to commit.</param>
        /// <exception cref="SQLPersistenceProviderException">Any Error pertinent to the Cybule (EC to SQL).</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.InvalidQueryParametersException">Wrong input parameters to the method.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.SQLStatementBuilderException">Generic <see cref="SQLStatementBuilder"/> exception.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SchemaMapException">Invalid <see cref="ECClassMap"/>.</exception>
        public void UpdateInstance(SQLInstance instance)
        {
            CommitInstance(instance, GetStatements(CommitOperationType.Update));
        }

        /// <summary>Deletes an existing instance.</summary>
        /// <param name="instance">The instance to commit.</param>
        /// <exception cref="SQLPersistenceProviderException">Any Error pertinent to the Cybule (EC to SQL).</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.InvalidQueryParametersException">Wrong input parameters to the method.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.SQLStatementBuilderException">Generic <see cref="SQLStatementBuilder"/> exception.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SchemaMapException">Invalid <see cref="ECClassMap"/>.</exception>
        public void DeleteInstance(SQLInstance instance)
        {
            CommitInstance(instance, GetStatements(CommitOperationType.Delete));
        }
        #endregion

        private List<StatementAndParams> GetStatements(CommitOperationType type)
        {
            string message;
            try
            {
                
               // Source and target maps are null for plain class writers and set only for
               // relationship writers.
               return m_sqlBuilder.GetStatementsByType(type, m_classMap, m_sourceMap, m_targetMap);
            }
            catch (Exception e)
            {
                message = string.Format(CultureInfo.InvariantCulture,
                                        LocalizedStrings.FailedToGenerate3StatementsForAnInstanceOfTheClass0BecauseOfAnExceptionOfTheType1WithTheMessage2,
                                        m_classMap.ECClassName, e.GetType().Name, e.Message, type);
                // Only the message of the original exception is kept; its type name is folded into
                // the text and its stack is lost.
                throw new SQLPersistenceProviderException(message);
            }
            
        }
        /// <summary>Commit an instance to the Db.</summary>
        /// <param name="instance">The instance to commit.</param>
        /// <param name="statements">The statement to execute to the Db</param>
        /// <exception cref="SQLPersistenceProviderException">Any Error pertinent to the Cybule (EC to SQL).</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.InvalidQueryParametersException">Wrong input parameters to the method.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SQLBuilder.SQLStatementBuilderException">Generic <see cref="SQLStatementBuilder"/> exception.</exception>
        /// <exception cref="Bentley.EC.SchemaMapping.SchemaMapException">Invalid <see cref="ECClassMap"/>.</exception>
        /// <exception cref="Bentley.EC.DBStructure.DBSchemaException">Invalid <see cref="Database"/>.</exception>
        protected void CommitInstance(SQLInstance instance, List<StatementAndParams> statements)
        {
            foreach (StatementAndParams statementAndParams in statements)
            {
                //If we are inserting to a wrapping table we need to generate a PK
                if (statementAndParams.StatementType == CommitOperationType.Insert)
                {
                    // Keys and obligatory defaults are written into the instance's extra columns
                    // before the values map is built, so BuildValuesMap below picks them up as
                    // extended data.
                    GeneratePrimaryKeys(instance, statementAndParams.QueriedTable);
                    // Runs after key generation; it only adds columns not already present, so a
                    // generated key column is never replaced by a default.
                    SetObligatoryColumns(instance, statementAndParams.QueriedTable);
                }
                List<object> parameters;
                //We want to convert the params references to values
                try
                {
                    // The values map is rebuilt for every statement, because each insert may have
                    // just added generated keys for its own table.
                    parameters = ResolveParametersReferences(statementAndParams.Parameters, 
                                    BuildValuesMap(instance, statementAndParams.StatementType));
                }
                catch (Exception e)
                {
                    
                    var message = string.Format(CultureInfo.InvariantCulture,
                                                LocalizedStrings.FailedToExtractParametersFromAnInstanceOfTheClass0BecauseOfAnExceptionOfTheType1WithTheMessage2OnTheStatement3,
                                                m_classMap.ECClassName, e.GetType().Name, e.Message, statementAndParams.Statement);
                    throw new SQLPersistenceProviderException(message);
                    
                }
                int rowsAffected = 0;
                //Execute the statement
                try
                {
                    // Statements run in list order, so a table whose key is referenced by a later
                    // statement must come earlier in the list.
                    rowsAffected = m_sqlAdapter.ExecuteCommand(statementAndParams.Statement,
                                                              parameters.ToArray()); 
                }
                catch (Exception e)
                {
                    string message = string.Format(CultureInfo.InvariantCulture,
                                                   LocalizedStrings.FailedToExecuteCommitStatement3ForAnInstanceOfClass0BecauseOfAnExceptionOfTheType1WithTheMessage2,
                                                   m_classMap.ECClassName, e.GetType().Name, e.Message, statementAndParams.Statement, instance.ID, instance.GlobalIdSpecificationProperty);
                    throw new SQLPersistenceProviderException(message);
                }
                //Check number of affected rows: commit should change at least one row
                if (rowsAffected < 1)
                    throw new UnexpectedNumberOfRowsAffectedException(string.Format(CultureInfo.InvariantCulture,
                                                                                    LocalizedStrings.CommitStatement0HasAffected1RowsWhileExpectedToAffectOnlyOne,
                                                                                    statementAndParams.GetStatementPreview(), rowsAffected), rowsAffected);
            }
        }

        private Dictionary<TableColumn, object> BuildValuesMap(SQLInstance sqlInstance, CommitOperationType operation)
        {
            // Keeps track of the value for each column
            Dictionary<TableColumn,object> valuesMap = new Dictionary<TableColumn, object>();

            //A read-only instance id is not written on insert.
            if (!m_classMap.Instance.ID.Empty)
                if (!m_classMap.Instance.ID.IsReadOnly || operation != CommitOperationType.Insert)
                {
                    // Added first so the instance id wins over any property or extra column mapped
                    // to the same column, since later additions never replace a value.
                    AddValueIfMapped("Instance ID", sqlInstance.ID, m_classMap.Instance.ID, valuesMap);
                    foreach (TableColumn tableColumn in m_classMap.InstanceIDColumns)
                    {
                        // Joined id columns copy the value of the id column they are joined with;
                        // that column must already be in the map or the lookup throws.
                        if (!valuesMap.ContainsKey(tableColumn))
                            valuesMap.Add(tableColumn, valuesMap[m_classMap.JoinedWithIDColumnsMap[tableColumn]]);
                    }
                }
                
            //Relationship instances also write their source and target keys.
            SQLRelationshipInstance sqlRelInstance = sqlInstance as SQLRelationshipInstance;
            if (null != sqlRelInstance)
                AddSourceTargetKeysValues(sqlRelInstance, valuesMap);
                
            //Add or update regular properties
            foreach (ECPropertyMap propertyMap in m_classMap.PropertyMaps)
            {
                // Read-only and unmapped properties, and properties absent from the instance, are
                // left out, so their columns only get values from elsewhere or not at all.
                if (propertyMap.State == States.Active && 
                    !propertyMap.IsReadOnly &&
                    sqlInstance.Properties.ContainsKey(propertyMap.ECPropertyName))
                            AddValueIfMapped(propertyMap.ECPropertyName, sqlInstance.Properties[propertyMap.ECPropertyName], 
                                             propertyMap, valuesMap);
            }

            //Add or update extended columns
            MultiFieldMap extendedDataMap = new MultiFieldMap {TableColumnProcessor = null};

            foreach (KeyValuePair<string, object> extraColumn in sqlInstance.ExtraColumns)
            {
                TableColumn column;
                // One map object is reused for every extra column, so it is emptied before each
                // single column is added.
                extendedDataMap.Columns.Clear();
                try
                {
                    // An extra column key that cannot be parsed into a table column is skipped
                    // silently rather than failing the commit.
                    column = new TableColumn(extraColumn.Key);
                }
                catch (Exception)
                {
                    continue;
                }
                extendedDataMap.Columns.Add(column);
                // With no processor set, the raw value goes to the single column as is.
                AddValueIfMapped("ExtendedData", extraColumn.Value, extendedDataMap, valuesMap);
            }
            
            return valuesMap;
        }

        private void AddSourceTargetKeysValues(SQLRelationshipInstance instance, IDictionary<TableColumn,object> map)
        {
            // Null when this writer does not hold a relationship map; then the keys map stays
            // unfilled and the value checks below decide.
            ECRelationshipMap relMap = m_classMap as ECRelationshipMap;
            MultiFieldMap keysMap = new MultiFieldMap();

            // A foreign key joins the source key to the target key columns of the target's row: those
            // columns take the source's ID, and the row is found by the target's own instance ID.
            if (null != relMap && relMap.IsFKRelationship)
            {
                keysMap.Fill(relMap.TargetKey);
                keysMap.TableColumnProcessor = m_sourceMap.Instance.ID.TableColumnProcessor;
                AddValueIfMapped("SourceKey", instance.Source.ID, keysMap, map);
                AddValueIfMapped("TargetKey", instance.Target.ID, m_targetMap.Instance.ID, map);
                return;
            }

            //Handle source key data
            if (null != relMap)
                if (!relMap.SourceKey.Empty)
                    keysMap.Fill(relMap.SourceKey);
                else
                    keysMap.Fill(m_sourceMap.Instance.ID);

            //We take the processor we used when mapped the source class
            keysMap.TableColumnProcessor = m_sourceMap.Instance.ID.TableColumnProcessor;

            // A source key left in the map earlier keeps its value, since added values never
            // replace existing ones.
            AddValueIfMapped("SourceKey", instance.Source.ID, keysMap, map);

            //Handle target key data
            keysMap.Reset();

            if (null != relMap)
                if (!relMap.TargetKey.Empty)
                    keysMap.Fill(relMap.TargetKey);
                else
                    keysMap.Fill(m_targetMap.Instance.ID.Columns);

            //We take the processor we used when mapped the target class
            keysMap.TableColumnProcessor = m_targetMap.Instance.ID.TableColumnProcessor;

            AddValueIfMapped("TargetKey", instance.Target.ID, keysMap, map);
        }

        //Process the val and add the values to the map for the columns that have no value yet.
        //Columns that already have a value keep it.
        private void AddValueIfMapped(string propertyName, object val, MultiFieldMap mfMap, IDictionary<TableColumn,object> valMap)
        {
            //Each processor will return a list of values when splitting the ecproperty value to columns values.
            List<object> colValues = new List<object>();
            
            //The property is a single value primitive mapped to a single field (e.g. int, string, double,datetime).
            if(string.IsNullOrEmpty(mfMap.TableColumnProcessor))
            {
                // Without a processor there is no way to split one value over several columns, so
                // more than one column is rejected.
                if (mfMap.Columns.Count > 1)
                    throw new SQLPersistenceProviderException(
                        string.Format(CultureInfo.InvariantCulture,
                                      LocalizedStrings.NoValueProcessorSetForMultiFieldMappingOfProperty0, propertyName));
                colValues.Add(val);
            }
            else
            {
                // The processor must return exactly one value per column, in the same order as
                // mfMap.Columns.
                colValues = m_sqlPersistenceProvider.ProcessBeforeCommit(m_classMap.ECClassName, propertyName, mfMap, val);
            }
            // For example, a processor returning 2 values for a 3 column map fails here instead of
            // writing a partial row.
            if (mfMap.Columns.Count != colValues.Count)
                throw new SQLPersistenceProviderException(
                    string.Format(CultureInfo.InvariantCulture,
                                  LocalizedStrings.ValueProcessor0SplittedValueIntoWrongNumberOfParts1While2Needed,
                                  mfMap.TableColumnProcessor, colValues.Count, mfMap.Columns.Count));

            //Update the Values map
            for (int i = 0; i < mfMap.Columns.Count; i++)
            {
                // First writer wins: a column already holding a value keeps it.
                if (!valMap.ContainsKey(mfMap.Columns[i]))
                    valMap.Add(mfMap.Columns[i], colValues[i]);
            }
        }

        private void GeneratePrimaryKeys(SQLInstance instance, string tableName)
        {
            // The indexer is used directly, so tableName is expected to exist in the database
            // schema.
            Table table = m_database.Tables[tableName];

            //If the table is not wrapping or has no candidates to PK we are done.
            if (table.PrimaryKey == null ||
                !m_classMap.InsertStatement.PrimaryKeyGenerators.ContainsKey(tableName) ||
                m_classMap.InsertStatement.PrimaryKeyGenerators[tableName] == SQLBuilderConstants.PKIsGeneratedByDatabase)
                return;

            //Get names for key candidates 
            string[] candidates = new string[table.PrimaryKey.Columns.Names.Count];
            // Candidates are the table's primary key column names, handed to the generator to
            // fill.
            table.PrimaryKey.Columns.Names.CopyTo(candidates, 0);

            string requested = null;
            if(m_classMap.InsertStatement.PrimaryKeyGenerators.ContainsKey(tableName))
                requested = m_classMap.InsertStatement.PrimaryKeyGenerators[tableName];
            
            IPrimaryKeyGenerator generator = null;
            if(!string.IsNullOrEmpty(requested))
            {
                //PK from upper layer
                if (requested == SQLBuilderConstants.PKIsGeneratedByUpperLayer)
                    generator = m_sqlPersistenceProvider;
                else
                    generator = InterfaceImplementationsManager<IPrimaryKeyGenerator>.Instance.GetImplementationInstance(requested);
            }
            //No more options
            else
                return;


            // Reached when the named generator has no registered implementation.
            if (null == generator)
                throw new SQLPersistenceProviderException(
                    string.Format(CultureInfo.InvariantCulture,
                                  LocalizedStrings.FailedToGeneratePrimaryKeyForTable0OfTheClass1BecauseFailedToGetAnInstanceOf2Generator,
                                  tableName, m_classMap.ECClassName, requested));
            
            // Each returned entry is keyed by column name and stored as an extra column under the
            // table-qualified full name, replacing any value already there.
            Dictionary<string, object> PKVals = generator.GetNewPK(m_sqlPersistenceProvider, m_classMap, tableName, candidates);
            foreach (KeyValuePair<string, object> value in PKVals)
            {
                TableColumn c = new TableColumn(tableName, value.Key);
                if (instance.ExtraColumns.ContainsKey(c.FullName))
                    instance.ExtraColumns[c.FullName] = value.Value;
                else
                    instance.ExtraColumns.Add(c.FullName, value.Value);
            }
        }

        //Add the columns of the table that need to be filled with their default values.
        private void SetObligatoryColumns(SQLInstance instance, string tableName)
        {
            foreach (TableColumnWithValue column in m_classMap.InsertStatement.ObligatoryDefaultValues.Values)
            {
                // Only defaults for the table being inserted are added, and an existing extra
                // column value is kept.
                if (column.TableName == tableName && 
                    !instance.ExtraColumns.ContainsKey(column.FullName))
                    instance.ExtraColumns.Add(column.FullName, column.Value);
            }
        }

        //Replace the table or column name with their values
        private List<object> ResolveParametersReferences(ICollection<object> paramsWithReferences, IDictionary<TableColumn,object> valuesMap)
        {
            List<object> values = new List<object>(paramsWithReferences.Count);

            string errorStartMessage = LocalizedStrings.UnableToGetTheValueForAParameterNamed0;
            
            foreach (object pwr in paramsWithReferences)
            {
                ColumnValueReferenceToken token = pwr as ColumnValueReferenceToken;
                //If it is a referece then the reference should exist in the values map
                if(null != token)
                {
                    object val;
                    TableColumn referencedColumn = token.ReferencedColumn;
                    // An unset reference means the statement builder produced an incomplete
                    // statement.
                    if ((null == referencedColumn) || referencedColumn.Empty)
                        throw new SQLStatementBuilderException(string.Format(CultureInfo.InvariantCulture, 
                                                                             LocalizedStrings.OneOfTheReferencesOnColumnValusIsNotSet));

                    if (!valuesMap.TryGetValue(referencedColumn, out val))
                        throw new SQLStatementBuilderException(string.Format(CultureInfo.InvariantCulture,
                                                                             errorStartMessage +
                                                                             LocalizedStrings.NoValueHaveBeenProvidedForThisColumn,
                                                                             referencedColumn.FullName));

                    //Find the column type in the db
                    Column dbColumn = null;
                    // The column type comes from the database schema, not the mapping; a column
                    // missing there cannot be converted and fails.
                    if (m_database.Tables.Contains(referencedColumn.TableName))
                    {
                        Table dbTable = m_database.Tables[referencedColumn.TableName];
                        if (dbTable.Columns.Contains(referencedColumn.ColumnName))
                            dbColumn = dbTable.Columns[referencedColumn.ColumnName];
                    }
                        
                    if (null == dbColumn)
                        throw new SQLStatementBuilderException(string.Format(CultureInfo.InvariantCulture, 
                                                                             LocalizedStrings.CannotDetermineTypeOfTheColumn0FromTheMappingOfTheClass1,
                                                                             referencedColumn.FullName, m_classMap.ECClassName));

                    //Add the value to the parameters
                    values.Add(dbColumn.Type.ConvertValue(val));
                }//Else it is a value that should be added to the parameters as is
                else
                {
                    // Literal parameters from the builder pass through unconverted.
                    values.Add(pwr);
                }
            }
            return values;
        }
    }
}
