/*
 * Reads rows of a polymorphic class query and turns each one into an SQLInstance of the most
 * specific class its class-specification columns point to. For each row, GetNextSQLInstance looks
 * up those column values, asks InstanceReclassifier for a matching class map, and lets the base
 * reader build the instance under that map. Rows with no matching map are skipped. MoveNext keeps
 * one instance read ahead, so the data reader is closed as soon as the last instance is handed
 * out.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.EC.Persistence.Query;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;

namespace Bentley.EC.SQLAdapter
    {
    internal class PolymorphicInstanceReader : InstanceReader
        {
        private SQLInstance m_nextInstance;

        public PolymorphicInstanceReader
            (
            SQLPersistenceProvider sqlPersistenceProvider,
            ECClassMap ecClassMap,
            SQLAdapter sqlAdapter,
            SQLStatementBuilder sqlBuilder,
            TokenSequence whereTokenSequence)
            : base
                (
                sqlPersistenceProvider,
                ecClassMap,
                sqlAdapter,
                sqlBuilder,
                whereTokenSequence
                )
            {
            }

        protected override SQLInstance GetNextSQLInstance()
            {
            // The shared m_classMap field must hold the polymorphic map on entry. Every exit below
            // puts it back, so the next row starts from the same map.
            ECPolymorphicClassMap polymorphicClassMap = m_classMap as ECPolymorphicClassMap;
            if (polymorphicClassMap == null)
                {
                throw new Exception(LocalizedStrings.PolymorphicInstanceReaderIsUsedForNonPolymorphicClassMap);
                }
            Dictionary<string, object> classSpecificationColumnValues = GetClassSpecificationColumnValues(polymorphicClassMap);
            m_classMap = InstanceReclassifier.GetBestSuitableClassMap(m_sqlPersistenceProvider, polymorphicClassMap,
                                                                      classSpecificationColumnValues);
            // If no class map matches the row's class-specification values, the row yields no
            // instance and GetSuitableSQLInstance moves on to the next row.
            if (m_classMap == null)
                {
                m_classMap = polymorphicClassMap;
                return null;
                }
            // The base reader builds the instance from m_classMap, so the chosen subclass map is
            // swapped in only for this call.
            SQLInstance sqlInstance = base.GetNextSQLInstance();
            m_classMap = polymorphicClassMap;

            return sqlInstance;
            }
        
        protected override void FillXData(SQLInstance resultInstance)
            {
            // Assumes the standard columns fill the first reader positions in list order. A key
            // already in ExtraColumns keeps its existing value.
            for (int i = 0; i < m_expectedStdColumns.Count; i++)
                {
                string colFullname = m_expectedStdColumns[i].FullName;
                if (!resultInstance.ExtraColumns.ContainsKey(colFullname))
                {
                    resultInstance.ExtraColumns.Add(colFullname, m_dataReader[i]);
                }
                }
            }

        private Dictionary<string, object> GetClassSpecificationColumnValues(ECPolymorphicClassMap polymorphicClassMap)
            {
            Dictionary<string, object> retValue = new Dictionary<string, object>();
            foreach (KeyValuePair<string, ClassSpecificationColumn> pair in polymorphicClassMap.ClassSpecificationColumns)
                {
                // Reader columns are laid out as all standard columns and then all extended ones.
                // For example, with 3 standard columns, extended index 1 is reader index 4.
                int index = m_expectedStdColumns.IndexOf(pair.Value);
                if (index < 0)
                    {
                    index = m_expectedExtColumns.IndexOf(pair.Value);
                    if (index < 0)
                        {
                        throw new Exception(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.Column0HasnTBeenSelectedForTheClass1, pair.Key, m_classMap));
                        }
                    else
                        {
                        index += m_expectedStdColumns.Count;
                        }
                    }
                retValue.Add(pair.Key, m_dataReader[index]);
                }
            return retValue;
            }

        public override bool MoveNext()
            {
            if (m_dataReader == null || m_dataReader.IsClosed)
                {
                return false;
                }
            // On the first call nothing is prefetched yet, so one instance is read now. If there
            // is none, the enumeration is empty.
            if (m_nextInstance == null)
                {
                m_nextInstance = GetSuitableSQLInstance();
                if (m_nextInstance == null)
                    {
                    return false;
                    }
                }
            m_currentInstance = m_nextInstance;
            // Reading one ahead lets the reader close at the end of the last row. The following
            // call then returns false through the IsClosed check.
            m_nextInstance = GetSuitableSQLInstance();
            return true;
            }

        private SQLInstance GetSuitableSQLInstance()
            {
            while (m_dataReader.Read())
                {
                SQLInstance sqlInstance = GetNextSQLInstance();
                // A null result means the row matched no class map, so the loop reads on.
                if (sqlInstance != null)
                    {
                    return sqlInstance;
                    }
                }
            m_dataReader.Close();
            return null;
            }
        }
    }
