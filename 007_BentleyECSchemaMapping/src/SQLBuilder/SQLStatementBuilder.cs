using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;
using Bentley.EC.DBStructure;
using Bentley.EC.Persistence.Query;

namespace Bentley.EC.SchemaMapping.SQLBuilder
    {
    /// <summary>What a statement is built for: selecting instances, or committing one.</summary>
    public enum CommitOperationType
        {
        ECQuerySelect,
        ECCommitInsert,
        ECCommitUpdate,
        ECCommitDelete,
        Insert = ECCommitInsert,
        Update = ECCommitUpdate,
        Delete = ECCommitDelete
        }

    /// <summary>The options of the database the statements are built for, as the SQL adapter hands them in.</summary>
    public class DBOptions
        {
        }

    /// <summary>Columns to select beside the mapped ones (they are read as extended data).</summary>
    [CLSCompliant (false)]
    public delegate ListOfColumns AdditionalColumns (ECClassMap classMap);

    /// <summary>A condition ANDed to every SELECT and COUNT of the class map.</summary>
    [CLSCompliant (false)]
    public delegate TokenSequence AdditionalWhereClause (ECClassMap classMap);

    /// <summary>Rewrites the WHERE clause of a SELECT or COUNT before it is turned into SQL.</summary>
    [CLSCompliant (false)]
    public delegate TokenSequence ModifyTokenSequence (ECClassMap classMap, TokenSequence whereTokenSequence);

    /// <summary>Turns a where criterion that the query layer does not know into tokens (the host's own criteria).</summary>
    [CLSCompliant (false)]
    public delegate TokenSequence ModifyWhereClause (WhereCriterion whereCriterion, ECQuery ecQuery);

    /// <summary>Thrown when a statement cannot be built from a class map and the tokens given.</summary>
    [Serializable]
    public class SQLStatementBuilderException : SchemaMapException
        {
        public SQLStatementBuilderException () { }
        public SQLStatementBuilderException (string message) : base (message) { }
        public SQLStatementBuilderException (string message, Exception innerException) : base (message, innerException) { }
        protected SQLStatementBuilderException (SerializationInfo info, StreamingContext context) : base (info, context) { }
        }

    /// <summary>
    /// A statement with "?" parameters. A parameter is either a value or a
    /// <see cref="ColumnValueReferenceToken"/> that the writer replaces by the instance's value of that column.
    /// </summary>
    public class StatementAndParams
        {
        private readonly string m_statement;
        private readonly List<object> m_parameters;
        private readonly CommitOperationType m_type;
        private readonly string m_queriedTable;

        public StatementAndParams (string statement, List<object> parameters, CommitOperationType statementType, string queriedTable)
            {
            m_statement = statement;
            m_parameters = parameters;
            m_type = statementType;
            m_queriedTable = queriedTable;
            }

        public string Statement { get { return m_statement; } }
        public ICollection<object> Parameters { get { return m_parameters; } }
        public CommitOperationType StatementType { get { return m_type; } }
        /// <summary>The table the statement reads or writes (the first one for a SELECT over several).</summary>
        public string QueriedTable { get { return m_queriedTable; } }

        public object[] GetArrayOfParameters () { return m_parameters.ToArray (); }

        /// <summary>The statement with its parameters written in place, for messages.</summary>
        public string GetStatementPreview () { return Preview (m_statement, m_parameters); }

        internal static string Preview (string sql, IList<object> parameters)
            {
            StringBuilder text = new StringBuilder ();
            int next = 0;
            foreach (char c in sql)
                {
                if (c == '?' && next < parameters.Count)
                    {
                    object value = parameters[next++];
                    text.Append (value is string ? "'" + value + "'" : Convert.ToString (value ?? "NULL", CultureInfo.InvariantCulture));
                    }
                else
                    text.Append (c);
                }
            return text.ToString ();
            }

        public override string ToString () { return GetStatementPreview (); }
        }

    /// <summary>Key and multi-column helpers shared by the statement builder and the SQL adapter.</summary>
    [CLSCompliant (false)]
    public static class SQLBuilderHelper
        {
        /// <summary>(C1 = v1 AND C2 = v2 ...) for the columns of a map and one value each.</summary>
        public static TokenSequence BuildWhereForMultiFieldMapping (MultiFieldMap map, List<object> columnValues)
            {
            if (map.Columns.Count != columnValues.Count)
                throw new SQLStatementBuilderException (string.Format (CultureInfo.InvariantCulture,
                    "{0} values were given for the {1} columns {2}.", columnValues.Count, map.Columns.Count, map.Columns));
            TokenSequence sequence = new TokenSequence ();
            sequence.AppendOpenBracket ();
            for (int i = 0; i < columnValues.Count; i++)
                {
                if (i > 0)
                    sequence.AppendLogicalOperator ("AND");
                sequence.AppendTableColumn (map.Columns[i]);
                sequence.AppendRelationalOperator (ValueComparisonOperation.EQUAL);
                sequence.AppendValue (columnValues[i]);
                }
            sequence.AppendCloseBracket ();
            return sequence;
            }

        /// <summary>The relationship's source key, or the source class's instance ID when the map names none.</summary>
        public static MultiFieldMap GetSourceKey (ECRelationshipMap relationshipMap, ECClassMap sourceMap)
            {
            return GetKey (relationshipMap.SourceKey, sourceMap);
            }

        /// <summary>The relationship's target key, or the target class's instance ID when the map names none.</summary>
        public static MultiFieldMap GetTargetKey (ECRelationshipMap relationshipMap, ECClassMap targetMap)
            {
            return GetKey (relationshipMap.TargetKey, targetMap);
            }

        private static MultiFieldMap GetKey (ListOfColumns key, ECClassMap classMap)
            {
            MultiFieldMap map = new MultiFieldMap ();
            map.Fill (key.Empty && null != classMap ? classMap.Instance.ID : key);
            if (null != classMap)
                map.TableColumnProcessor = classMap.Instance.ID.TableColumnProcessor;
            return map;
            }
        }

    /// <summary>
    /// Builds the SELECT, COUNT, INSERT, UPDATE and DELETE statements of a class map from its tables,
    /// joins, instance ID, property maps, constant columns and extended data, with "?" parameters.
    /// </summary>
    [CLSCompliant (false)]
    public class SQLStatementBuilder
        {
        private readonly DatabaseCollection m_databases;
        private readonly DBOptions m_options;

        public SQLStatementBuilder (DatabaseCollection databases, DBOptions options)
            {
            m_databases = databases;
            m_options = options;
            }

        public SubstituteTableName SubstituteTableNameDelegate { get; set; }
        public ModifyTokenSequence ModifyTokenSequenceDelegate { get; set; }
        public AdditionalWhereClause AdditionalWhereClauseDelegate { get; set; }
        public AdditionalColumns AdditionalColumnsDelegate { get; set; }

        #region columns

        /// <summary>The instance ID, relationship key and active property columns, each once, in that order.</summary>
        public ListOfColumns GetClassMapStdColumns (ECClassMap classMap)
            {
            ListOfColumns columns = new ListOfColumns ();
            AddDistinct (columns, classMap.Instance.ID);
            ECRelationshipMap relationshipMap = classMap as ECRelationshipMap;
            if (null != relationshipMap)
                {
                AddDistinct (columns, relationshipMap.SourceKey);
                AddDistinct (columns, relationshipMap.TargetKey);
                }
            foreach (ECPropertyMap propertyMap in SortedPropertyMaps (classMap))
                if (propertyMap.State == States.Active)
                    AddDistinct (columns, propertyMap.Columns);
            ECPolymorphicClassMap polymorphicMap = classMap as ECPolymorphicClassMap;
            if (null != polymorphicMap)
                AddDistinct (columns, polymorphicMap.ClassSpecificationColumns.Values);
            return columns;
            }

        /// <summary>The extended data columns the map asks for (and the additional ones), none of the standard ones.</summary>
        public ListOfColumns GetClassMapExColumns (ECClassMap classMap)
            {
            ListOfColumns standard = GetClassMapStdColumns (classMap);
            ListOfColumns columns = new ListOfColumns ();
            if (classMap.XDataSupport == XDataSupportTypes.SELECTED_ONLY)
                AddDistinct (columns, classMap.XData.SelectedColumns, standard);
            else if (classMap.XDataSupport != XDataSupportTypes.NOTHING)
                {
                Database database = GetDatabase (classMap);
                foreach (string tableName in classMap.Tables)
                    if (null != database && database.Tables.Contains (tableName))
                        foreach (Column column in database.Tables[tableName].Columns)
                            AddDistinct (columns, new[] { new TableColumn (tableName, column.Name) }, standard);
                }
            if (null != AdditionalColumnsDelegate)
                AddDistinct (columns, AdditionalColumnsDelegate (classMap) ?? new ListOfColumns (), standard);
            return columns;
            }

        private static void AddDistinct (ListOfColumns columns, IEnumerable<TableColumn> toAdd, ListOfColumns except = null)
            {
            foreach (TableColumn column in toAdd)
                if (!column.Empty && !columns.Contains (column) && (null == except || !except.Contains (column)))
                    columns.Add (column);
            }

        private static List<ECPropertyMap> SortedPropertyMaps (ECClassMap classMap)
            {
            List<ECPropertyMap> maps = new List<ECPropertyMap> ();
            foreach (ECPropertyMap propertyMap in classMap.PropertyMaps)
                maps.Add (propertyMap);
            maps.Sort ((a, b) => string.CompareOrdinal (a.ECPropertyName, b.ECPropertyName));
            return maps;
            }

        #endregion

        #region SELECT and COUNT

        public StatementAndParams GetSelectStatement (ECClassMap classMap, TokenSequence whereTokenSequence)
            {
            CheckClassMap (classMap);
            ListOfColumns columns = GetClassMapStdColumns (classMap);
            columns.AddRange (GetClassMapExColumns (classMap));
            List<string> names = columns.ConvertAll (c => c.FullName);
            return BuildQuery (classMap, "SELECT " + string.Join (", ", names.ToArray ()), whereTokenSequence);
            }

        public StatementAndParams GetCountStatement (ECClassMap classMap, TokenSequence whereTokenSequence)
            {
            CheckClassMap (classMap);
            return BuildQuery (classMap, "SELECT COUNT(*)", whereTokenSequence);
            }

        private StatementAndParams BuildQuery (ECClassMap classMap, string selectList, TokenSequence whereTokenSequence)
            {
            List<object> parameters = new List<object> ();
            List<string> conditions = new List<string> ();
            List<string> tables = new List<string> ();
            foreach (string table in classMap.Tables)
                tables.Add (table);

            foreach (InnerJoinElement join in classMap.SelectStatement.InnerJoins)
                conditions.Add (join.First.FullName + " = " + join.Second.FullName);
            ECRelationshipMap relationshipMap = classMap as ECRelationshipMap;
            if (null != relationshipMap)
                {
                // Key columns may lie in the related classes' tables; a foreign key joins them pairwise.
                foreach (TableColumn key in relationshipMap.SourceKey.Concat (relationshipMap.TargetKey))
                    if (!key.Empty && !tables.Contains (key.TableName))
                        tables.Add (key.TableName);
                if (relationshipMap.IsFKRelationship && relationshipMap.SourceKey.Count == relationshipMap.TargetKey.Count)
                    for (int i = 0; i < relationshipMap.SourceKey.Count; i++)
                        if (relationshipMap.SourceKey[i].TableName != relationshipMap.TargetKey[i].TableName)
                            conditions.Add (relationshipMap.SourceKey[i].FullName + " = " + relationshipMap.TargetKey[i].FullName);
                }
            if (!string.IsNullOrEmpty (classMap.SelectStatement.Where))
                conditions.Add ("(" + classMap.SelectStatement.Where + ")");
            foreach (ClassSpecificationColumn constant in classMap.ConstantColumns.Values)
                conditions.Add (ConstantCondition (constant, parameters));

            TokenSequence where = whereTokenSequence;
            if (null != ModifyTokenSequenceDelegate)
                where = ModifyTokenSequenceDelegate (classMap, where);
            if (null != where && where.Length > 0)
                conditions.Add ("(" + where.ToSql (parameters) + ")");
            if (null != AdditionalWhereClauseDelegate)
                {
                TokenSequence additional = AdditionalWhereClauseDelegate (classMap);
                if (null != additional && additional.Length > 0)
                    conditions.Add ("(" + additional.ToSql (parameters) + ")");
                }

            string sql;
            if (classMap.SelectStatement.Mode == SQLStatementMap.ConstructMode.Manual && !string.IsNullOrEmpty (classMap.SelectStatement.ManualStatement))
                sql = classMap.SelectStatement.ManualStatement;
            else
                sql = selectList + " FROM " + string.Join (", ", tables.ConvertAll (t => TableReference (classMap, t)).ToArray ());
            if (conditions.Count > 0)
                sql += (sql.IndexOf (" WHERE ", StringComparison.OrdinalIgnoreCase) < 0 ? " WHERE " : " AND ") + string.Join (" AND ", conditions.ToArray ());
            return new StatementAndParams (sql, parameters, CommitOperationType.ECQuerySelect, tables[0]);
            }

        private static string ConstantCondition (ClassSpecificationColumn constant, List<object> parameters)
            {
            string op = RelationalOperatorToken.ToSql (constant.ComparisonOperation);
            if (constant.ComparisonOperation == ValueComparisonOperation.IS_NULL || constant.ComparisonOperation == ValueComparisonOperation.IS_NOT_NULL)
                return constant.FullName + " " + op;
            if (constant.ComparisonOperation != ValueComparisonOperation.ANY_OF && constant.ComparisonOperation != ValueComparisonOperation.NONE_OF)
                {
                parameters.Add (constant.Value);
                return constant.FullName + " " + op + " ?";
                }
            // A list constant holds its values separated by commas (as InstanceReclassifier reads it): one parameter each.
            string[] values = constant.Value.Split (',');
            parameters.AddRange (values);
            return constant.FullName + " " + op + " (" + string.Join (", ", values.Select (v => "?").ToArray ()) + ")";
            }

        #endregion

        #region INSERT, UPDATE and DELETE

        /// <summary>
        /// The statements that select or commit one instance of the class map (one a table); throws when the
        /// map cannot be written that way, so a caller may also use it to ask whether the operation is supported.
        /// </summary>
        public List<StatementAndParams> GetStatementsByType (CommitOperationType type, ECClassMap classMap, ECClassMap sourceMap, ECClassMap targetMap)
            {
            CheckClassMap (classMap);
            List<StatementAndParams> statements = new List<StatementAndParams> ();
            if (type == CommitOperationType.ECQuerySelect)
                {
                statements.Add (GetSelectStatement (classMap, null));
                return statements;
                }
            ECRelationshipMap relationshipMap = classMap as ECRelationshipMap;
            if (null != relationshipMap && relationshipMap.IsFKRelationship)
                return GetForeignKeyStatements (type, relationshipMap, sourceMap, targetMap);

            ListOfColumns idColumns = classMap.InstanceIDColumns;
            List<string> tables = new List<string> ();
            foreach (string table in classMap.Tables)
                tables.Add (table);
            if (type == CommitOperationType.ECCommitDelete)
                tables.Reverse ();
            foreach (string table in tables)
                {
                ListOfColumns keys = new ListOfColumns (idColumns.FindAll (c => c.TableName == table));
                if (null != relationshipMap)
                    AddDistinct (keys, relationshipMap.SourceKey.Concat (relationshipMap.TargetKey).Where (c => c.TableName == table));
                ListOfColumns values = new ListOfColumns ();
                foreach (ECPropertyMap propertyMap in SortedPropertyMaps (classMap))
                    if (propertyMap.State == States.Active && !propertyMap.IsReadOnly)
                        AddDistinct (values, propertyMap.Columns.FindAll (c => c.TableName == table), keys);

                StatementAndParams statement;
                if (type == CommitOperationType.ECCommitInsert)
                    {
                    ListOfColumns columns = new ListOfColumns ();
                    if (!classMap.Instance.ID.IsReadOnly || classMap.InsertStatement.PrimaryKeyGenerators.ContainsKey (table) || null != relationshipMap)
                        AddDistinct (columns, keys);
                    AddDistinct (columns, values);
                    foreach (TableColumnWithValue obligatory in classMap.InsertStatement.ObligatoryDefaultValues.Values)
                        if (obligatory.TableName == table)
                            AddDistinct (columns, new TableColumn[] { new TableColumn (obligatory.TableName, obligatory.ColumnName) });
                    if (columns.Count == 0)
                        throw new SQLStatementBuilderException (string.Format (CultureInfo.InvariantCulture, "The mapping of the class {0} has no column of the table {1} to insert.", classMap.ECClassName, table));
                    statement = Insert (classMap, table, columns);
                    }
                else
                    {
                    if (keys.Count == 0)
                        throw new SchemaMapException (string.Format (CultureInfo.InvariantCulture, "The mapping of the class {0} has no instance ID column in the table {1}.", classMap.ECClassName, table));
                    if (type == CommitOperationType.ECCommitUpdate && values.Count == 0)
                        continue;
                    statement = type == CommitOperationType.ECCommitUpdate ? Update (classMap, table, values, keys) : Delete (classMap, table, keys);
                    }
                statements.Add (statement);
                }
            if (statements.Count == 0)
                throw new SQLStatementBuilderException (string.Format (CultureInfo.InvariantCulture, "The mapping of the class {0} has no writable property to update.", classMap.ECClassName));
            return statements;
            }

        /// <summary>
        /// A foreign-key relationship lives in the rows of one of the related classes: inserting it sets the
        /// key columns of that row, deleting it sets them to NULL. The row is found by the related class's
        /// instance ID columns in the table.
        /// </summary>
        private List<StatementAndParams> GetForeignKeyStatements (CommitOperationType type, ECRelationshipMap relationshipMap, ECClassMap sourceMap, ECClassMap targetMap)
            {
            List<StatementAndParams> statements = new List<StatementAndParams> ();
            ListOfColumns relatedIds = new ListOfColumns ();
            if (null != sourceMap)
                AddDistinct (relatedIds, sourceMap.InstanceIDColumns);
            if (null != targetMap)
                AddDistinct (relatedIds, targetMap.InstanceIDColumns);
            ListOfColumns allKeys = new ListOfColumns (relationshipMap.SourceKey.Concat (relationshipMap.TargetKey));
            foreach (string table in relationshipMap.Tables)
                {
                // The row is the related class's whose instance ID columns lie in this table.
                ListOfColumns rowKeys = new ListOfColumns (relatedIds.FindAll (c => c.TableName == table));
                ListOfColumns foreignKeys = new ListOfColumns (allKeys.FindAll (c => c.TableName == table && !relatedIds.Contains (c)));
                if (type == CommitOperationType.ECCommitUpdate || rowKeys.Count == 0 || foreignKeys.Count == 0)
                    throw new SQLStatementBuilderException (string.Format (CultureInfo.InvariantCulture,
                        "The foreign-key relationship {0} cannot be written as {1}: its keys in the table {2} do not tell the row and the foreign key apart.", relationshipMap.ECClassName, type, table));
                List<object> parameters = new List<object> ();
                string set = string.Join (", ", foreignKeys.ConvertAll (c => c.ColumnName + (type == CommitOperationType.ECCommitInsert ? " = ?" : " = NULL")).ToArray ());
                if (type == CommitOperationType.ECCommitInsert)
                    parameters.AddRange (foreignKeys.ConvertAll (c => (object)new ColumnValueReferenceToken (c)));
                ListOfColumns conditions = new ListOfColumns (rowKeys);
                if (type == CommitOperationType.ECCommitDelete)
                    conditions.AddRange (foreignKeys);
                statements.Add (new StatementAndParams ("UPDATE " + TableName (relationshipMap, table) + " SET " + set + " WHERE " + KeyCondition (conditions, parameters),
                    parameters, type, table));
                }
            return statements;
            }

        private StatementAndParams Insert (ECClassMap classMap, string table, ListOfColumns columns)
            {
            List<object> parameters = columns.ConvertAll (c => (object)new ColumnValueReferenceToken (c));
            string sql = "INSERT INTO " + TableName (classMap, table) + " (" + string.Join (", ", columns.ConvertAll (c => c.ColumnName).ToArray ())
                + ") VALUES (" + string.Join (", ", columns.ConvertAll (c => "?").ToArray ()) + ")";
            return new StatementAndParams (sql, parameters, CommitOperationType.ECCommitInsert, table);
            }

        private StatementAndParams Update (ECClassMap classMap, string table, ListOfColumns values, ListOfColumns keys)
            {
            List<object> parameters = values.ConvertAll (c => (object)new ColumnValueReferenceToken (c));
            string sql = "UPDATE " + TableName (classMap, table) + " SET " + string.Join (", ", values.ConvertAll (c => c.ColumnName + " = ?").ToArray ())
                + " WHERE " + KeyCondition (keys, parameters);
            return new StatementAndParams (sql, parameters, CommitOperationType.ECCommitUpdate, table);
            }

        private StatementAndParams Delete (ECClassMap classMap, string table, ListOfColumns keys)
            {
            List<object> parameters = new List<object> ();
            string sql = "DELETE FROM " + TableName (classMap, table) + " WHERE " + KeyCondition (keys, parameters);
            return new StatementAndParams (sql, parameters, CommitOperationType.ECCommitDelete, table);
            }

        private static string KeyCondition (ListOfColumns keys, List<object> parameters)
            {
            parameters.AddRange (keys.ConvertAll (c => (object)new ColumnValueReferenceToken (c)));
            return string.Join (" AND ", keys.ConvertAll (c => c.ColumnName + " = ?").ToArray ());
            }

        #endregion

        #region tables

        private static void CheckClassMap (ECClassMap classMap)
            {
            if (null == classMap)
                throw new ArgumentNullException ("classMap");
            if (classMap.Tables.Count == 0)
                throw new SchemaMapException (string.Format (CultureInfo.InvariantCulture, "The mapping of the class {0} names no table.", classMap.ECClassName));
            if (!(classMap is ECRelationshipMap) && classMap.Instance.ID.Empty)
                throw new SchemaMapException (string.Format (CultureInfo.InvariantCulture, "The mapping of the class {0} has no instance ID column.", classMap.ECClassName));
            }

        private Database GetDatabase (ECClassMap classMap)
            {
            if (null == m_databases || string.IsNullOrEmpty (classMap.DatabaseName) || !m_databases.Contains (classMap.DatabaseName))
                return null;
            return m_databases[classMap.DatabaseName];
            }

        /// <summary>The table's name in the database: the substitute's answer when a substitute is set.</summary>
        private string TableName (ECClassMap classMap, string table)
            {
            if (null == SubstituteTableNameDelegate)
                return table;
            Database database = GetDatabase (classMap);
            string pattern = null != database && database.Tables.Contains (table) ? database.Tables[table].NamePattern : null;
            return SubstituteTableNameDelegate (classMap, table, pattern) ?? table;
            }

        /// <summary>A FROM entry; a substituted name keeps the mapped name as its alias, which the columns use.</summary>
        private string TableReference (ECClassMap classMap, string table)
            {
            string actual = TableName (classMap, table);
            return actual == table ? table : actual + " " + table;
            }

        #endregion
        }
    }
