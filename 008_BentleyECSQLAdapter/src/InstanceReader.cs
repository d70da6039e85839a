using System;
using System.Diagnostics;
using System.Data.SqlClient;
using System.Globalization;
using System.Collections.Generic;

using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;

namespace Bentley.EC.SQLAdapter
    {
    /// <summary>
    /// Represents instance reader.
    /// </summary>
    [CLSCompliant(false)]
    public class InstanceReader : IInstanceReader
        {
        /// <summary>Sql persistence provider.</summary>
        protected SQLPersistenceProvider m_sqlPersistenceProvider;
        /// <summary>Sql adapter.</summary>
        protected SQLAdapter m_sqlAdapter;
        /// <summary>Ec class map.</summary>
        protected ECClassMap m_classMap;
        /// <summary>Data reader.</summary>
        protected DataReader m_dataReader;
        /// <summary>Sql statement builder.</summary>
        protected SQLStatementBuilder m_sqlBuilder;
        /// <summary>Statement and params.</summary>
        protected StatementAndParams m_statementAndParams;
        /// <summary>Property condition.</summary>
        protected TokenSequence m_propertyCondition;
        /// <summary>Expected standard columns.</summary>
        protected ListOfColumns m_expectedStdColumns;
        /// <summary>Expected extended columns.</summary>
        protected ListOfColumns m_expectedExtColumns;
        /// <summary>Current instance.</summary>
        protected SQLInstance m_currentInstance;

        private CultureInfo m_invariantCultureInfo;                 //!< Invariant CultureInfo.

        /// <summary>
        /// Initializes a new instance of the <see cref="InstanceReader"/> class.
        /// </summary>
        /// <param name="sqlPersistenceProvider">Sql persistence provider.</param>
        /// <param name="ecClassMap">Ec class map.</param>
        /// <param name="sqlAdapter">Sql adapter.</param>
        /// <param name="sqlBuilder">Sql builder.</param>
        /// <param name="whereTokenSequence">Where token sequence.</param>
        public InstanceReader(SQLPersistenceProvider sqlPersistenceProvider, ECClassMap ecClassMap, SQLAdapter sqlAdapter, SQLStatementBuilder sqlBuilder, TokenSequence whereTokenSequence)
            {
            m_sqlPersistenceProvider = sqlPersistenceProvider;
            m_sqlAdapter = sqlAdapter;
            m_classMap = ecClassMap;
            m_sqlBuilder = sqlBuilder;
            m_propertyCondition = whereTokenSequence;
            }

        /// <summary>
        /// Gets the statement and params.
        /// </summary>
        /// <value>The statement and params.</value>
        protected StatementAndParams StatementAndParams
            {
            get
                {
                if (null == m_statementAndParams)
                    {
                    // Built lazily on first use; FillExpectedColumns must follow it, since Reset
                    // and GetValues rely on the expected column lists being filled alongside the
                    // statement.
                    m_statementAndParams = GetStatementAndParams;
                    FillExpectedColumns();
                    }
                return m_statementAndParams;
                }
            }

        /// <summary>
        /// Fill expected columns.
        /// </summary>
        protected virtual void FillExpectedColumns()
            {
            // Standard columns come first in the result row and extended columns follow them,
            // which is the layout FillXData's offset arithmetic assumes.
            m_expectedStdColumns = m_sqlBuilder.GetClassMapStdColumns(m_classMap);
            m_expectedExtColumns = m_sqlBuilder.GetClassMapExColumns(m_classMap);
            }

        /// <summary>
        /// Gets the statement and params.
        /// </summary>
        /// <value>The statement and params.</value>
        protected virtual StatementAndParams GetStatementAndParams
            {
            get { return m_sqlBuilder.GetSelectStatement(m_classMap, m_propertyCondition); }
            }

        /// <summary>
        /// Creates new instance.
        /// </summary>
        /// <returns>SQL instance.</returns>
        protected virtual SQLInstance CreateNewInstance()
            {
            return new SQLInstance();
            }

        /// <summary>
        /// Gets the values.
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        /// <param name="columns">Columns.</param>
        /// <param name="valueProcessor">Value processor.</param>
        /// <param name="processorParameters">Processor parameters.</param>
        /// <returns></returns>
        protected object GetValues(string propertyName, ListOfColumns columns, string valueProcessor, Dictionary<string, string> processorParameters)
            {
            MultiFieldMap mfMap = new MultiFieldMap();
            mfMap.Columns.Add(columns);
            mfMap.TableColumnProcessor = valueProcessor;
            mfMap.ProcessorParameters = processorParameters;
            return GetValues(propertyName, mfMap);
            }

        /// <summary>
        /// Gets the values.
        /// </summary>
        /// <param name="propertyName">Name of the property.</param>
        /// <param name="mfMap">Mf map.</param>
        /// <returns></returns>
        protected object GetValues(string propertyName, MultiFieldMap mfMap)
            {
            List<object> values = new List<object>();
            int index;
            foreach (TableColumn column in mfMap.Columns)
                {
                // A column's position in the standard list is its ordinal in the data reader; a
                // column not in that list was not selected and cannot be read.
                index = m_expectedStdColumns.IndexOf(column);
                if (index < 0)
                    throw new Exception(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Column0HasnTBeenSelectedForTheClass1, column, m_classMap));
                values.Add(m_dataReader[index]);
                }
            // Without a value processor only a single-column mapping is allowed, and the raw field
            // value is returned unchanged.
            if (String.IsNullOrEmpty(mfMap.TableColumnProcessor))
                {
                // Several columns with no processor have no way to be merged into one property
                // value, so this is rejected rather than silently keeping the first.
                if (1 < mfMap.Columns.Count)
                    throw new SQLPersistenceProviderException(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.NoValueProcessorSetForMultiFieldMappingOfProperty0, propertyName));
                return values[0];
                }

            // With a processor, all column values, in mapping order, are handed to the provider to
            // merge into one property value.
            return m_sqlPersistenceProvider.ProcessAfterSelect(m_classMap.ECClassName, propertyName, mfMap, values);
            }

        /// <summary>
        /// Gets the next SQL instance.
        /// </summary>
        /// <returns>SQL instance.</returns>
        protected virtual SQLInstance GetNextSQLInstance()
            {
            SQLInstance instance = CreateNewInstance();
            // The ID is read only when the mapping defines ID columns; otherwise the instance
            // keeps whatever ID CreateNewInstance gave it.
            if (!m_classMap.Instance.ID.Empty)
                {
                try
                    {
                    instance.ID = GetValues("Instance ID", m_classMap.Instance.ID);
                    }
                catch (Exception ex)
                    {
                    // Any failure is rewrapped with the class and the inner exception's type name
                    // and message; the inner exception object itself is not kept.
                    throw new SQLPersistenceProviderException(
                        String.Format(
                        CultureInfo.InvariantCulture,
                        LocalizedStrings.CanTRetrieveInstanceIDForClass0CaughtAnExceptionOfType1WithMessage2,
                        m_classMap, ex.GetType().Name, ex.Message
                        ));
                    }
                }

            instance.ClassName = m_classMap.ECClassName;
            instance.SchemaName = m_classMap.SchemaName;

            // Properties must be filled before extra data, because FillXData skips names already
            // present among the properties.
            FillProperties(instance);
            FillXData(instance);

            return instance;
            }

        /// <summary>
        /// Fill properties.
        /// </summary>
        /// <param name="resultInstance">Result instance.</param>
        protected virtual void FillProperties(SQLInstance resultInstance)
            {
            string propertyName;
            foreach (ECPropertyMap propertyMap in m_classMap.PropertyMaps)
                {
                // Null maps and maps not in the Active state are skipped, so such properties are
                // left unset on the instance.
                if (null != propertyMap && propertyMap.State == States.Active)
                    {
                    propertyName = propertyMap.ECPropertyName;
                    try
                        {
                        resultInstance.Properties[propertyName] = GetValues(propertyName, propertyMap);
                        }
                    catch (Exception ex)
                        {
                        throw new SQLPersistenceProviderException(
                            String.Format(CultureInfo.InvariantCulture,
                            LocalizedStrings.CanTRetrieveProperty0OfClass3CaughtAnExceptionOfType1WithMessage2,
                            propertyName, ex.GetType().Name, ex.Message, m_classMap.ECClassName
                            ));
                        }
                    }
                }
            }

        /// <summary>
        /// Fill X data.
        /// </summary>
        /// <param name="resultInstance">Result instance.</param>
        protected virtual void FillXData(SQLInstance resultInstance)
            {
            // When the row width differs from the expected standard and extended columns, every field
            // in the row, including mapped ones, is copied into the extra columns by its reader name.
            if (m_expectedStdColumns.Count + m_expectedExtColumns.Count != m_dataReader.FieldCount)
                {
                //go over all columns and add them all to extra columns if they are not already there
                for (int i = 0; i < m_dataReader.FieldCount; i++)
                    {
                    string name = m_dataReader.GetName(i);
                    // Duplicate column names keep the first value seen.
                    if (!resultInstance.ExtraColumns.ContainsKey(name))
                        resultInstance.ExtraColumns.Add(name, m_dataReader[i]);
                    }
                }
            else
                {
                for (int i = 0; i < m_expectedExtColumns.Count; i++)
                    {
                    // Extended columns sit after the standard ones; for example, with 5 standard
                    // columns the extended column i is at ordinal i + 5.
                    int index = i + m_expectedStdColumns.Count;
                    string name = m_expectedExtColumns[i].FullName;
                    if (!resultInstance.Properties.ContainsKey(name) && !resultInstance.ExtraColumns.ContainsKey(name))
                        resultInstance.ExtraColumns.Add(name, m_dataReader[index]);
                    }
                }
            }

        /// <summary>
        /// Gets or sets the invariant culture info.
        /// </summary>
        /// <value>The invariant culture info.</value>
        protected CultureInfo InvariantCultureInfo
            {
            get
                {
                if (null == m_invariantCultureInfo)
                    {
                    // An empty culture name with no user overrides yields the invariant culture.
                    m_invariantCultureInfo = new CultureInfo(string.Empty, false);
                    }
                return m_invariantCultureInfo;
                }
            set { m_invariantCultureInfo = value; }
            }

        //IEnumerator<SQLInstance> Members            

        /// <summary>
        /// Resets this instance.
        /// </summary>
        public virtual void Reset()
            {
            // Closes any reader left open by an earlier pass so the statement can be run again
            // from the start.
            if (null != m_dataReader && !m_dataReader.IsClosed)
                {
                m_dataReader.Close();
                }
            try
                {
                // Touching StatementAndParams here also fills the expected column lists that the
                // count check below reads.
                m_dataReader = m_sqlAdapter.ExecuteStatement(StatementAndParams.Statement, StatementAndParams.GetArrayOfParameters());
                }
            catch (Exception ex)
                {
                throw new Exception(
                    String.Format(CultureInfo.InvariantCulture,
                    LocalizedStrings.DatabaseHasFailedToExecuteStatement0BecauseOfAnError1,
                    StatementAndParams.Statement,
                    ex.Message
                    ));
                }
            int expectedColumnsCount = m_expectedStdColumns.Count + m_expectedExtColumns.Count;
            // A mismatch is only traced, not thrown; the reading that follows works by ordinal and
            // extra columns.
            if (m_dataReader.FieldCount != expectedColumnsCount)
                {
                Trace.WriteLine(
                    String.Format(CultureInfo.InvariantCulture,
                        LocalizedStrings.DatabaseReturnedUnexpectedNumberOfFields0InsteadOf1WhileSelectingAnInstaceOfTheClass2,
                        m_dataReader.FieldCount,
                        expectedColumnsCount,
                        m_classMap.ECClassName
                        ));
                }
            }

        /// <summary>
        /// Gets the current element in the collection.
        /// </summary>
        /// <value></value>
        /// <returns>The current element in the collection.</returns>
        public object Current
            {
            get { return m_currentInstance; }
            }

        /// <summary>
        /// Advances the enumerator to the next element of the collection.
        /// </summary>
        /// <returns>
        /// true if the enumerator was successfully advanced to the next element; false if the enumerator has passed the end of the collection.
        /// </returns>
        /// <exception cref="T:System.InvalidOperationException">
        /// The collection was modified after the enumerator was created.
        /// </exception>
        public virtual bool MoveNext()
            {
            // Returns false once the reader is missing or closed, so MoveNext before Reset, or
            // after the end, yields nothing.
            if (null != m_dataReader && !m_dataReader.IsClosed)
                {
                if (m_dataReader.Read())
                    {
                    m_currentInstance = GetNextSQLInstance();
                    return true;
                    }
                // Closed as soon as the last row has been read, so a full enumeration releases the
                // reader without waiting for Dispose.
                m_dataReader.Close();
                }
            return false;
            }

        #region ICountingEnumerator< SQLInstance > Members

        SQLInstance System.Collections.Generic.IEnumerator<SQLInstance>.Current
            {
            get { return m_currentInstance; }
            }
        #endregion

        #region IEnumerable Members

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
            {
            return GetEnumerator();
            }

        #endregion

        #region IEnumerable<SQLInstance> Members

        /// <summary>
        /// Returns an enumerator that iterates through the collection.
        /// </summary>
        /// <returns>
        /// A <see cref="T:System.Collections.Generic.IEnumerator`1"></see> that can be used to iterate through the collection.
        /// </returns>
        public System.Collections.Generic.IEnumerator<SQLInstance> GetEnumerator()
            {
            // Each enumeration re-executes the query and returns this same object, so two
            // enumerations at once share one reader and one current instance.
            Reset();
            return this;
            }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
            {
            // Only the data reader is released; the adapter and builder are not owned here and
            // stay open.
            if (null != m_dataReader && !m_dataReader.IsClosed)
                {
                m_dataReader.Close();
                }
            }

        #endregion

        }
    }
