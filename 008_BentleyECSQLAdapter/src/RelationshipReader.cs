using System;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Reads the instances of a relationship map: each row gives a <see cref="SQLRelationshipInstance"/> with
    /// its properties and the instance IDs of its source and target, read from the relationship's keys.
    /// </summary>
    [CLSCompliant(false)]
    public class RelationshipReader : InstanceReader
    {
        private readonly ECClassMap m_sourceMap;
        private readonly ECClassMap m_targetMap;

        public RelationshipReader(ECRelationshipMap relationshipMap, ECClassMap sourceMap, ECClassMap targetMap,
            SQLPersistenceProvider sqlPersistenceProvider, SQLAdapter sqlAdapter, SQLStatementBuilder sqlBuilder, TokenSequence whereTokenSequence)
            : base(sqlPersistenceProvider, relationshipMap, sqlAdapter, sqlBuilder, whereTokenSequence)
        {
            if (null == sourceMap)
                throw new SQLPersistenceProviderException(LocalizedStrings.RelationshipReaderNeedsAMappingOfOneOfSourceClassDecendants);
            if (null == targetMap)
                throw new SQLPersistenceProviderException(LocalizedStrings.RelationshipReaderNeedsAMappingOfOneOfTargetClassDecendants);
            m_sourceMap = sourceMap;
            m_targetMap = targetMap;
        }

        /// <summary>
        /// A foreign-key relationship is stored in the row of one end: its ends are identified by their classes'
        /// instance IDs, which the select adds to the relationship's own columns (as extended columns).
        /// </summary>
        private bool ReadsEndIDs
        {
            get { return ((ECRelationshipMap)m_classMap).IsFKRelationship; }
        }

        private T WithEndIDColumns<T>(Func<T> build)
        {
            if (!ReadsEndIDs)
                return build();
            AdditionalColumns previous = m_sqlBuilder.AdditionalColumnsDelegate;
            ECClassMap relationshipMap = m_classMap;
            m_sqlBuilder.AdditionalColumnsDelegate = map =>
                {
                ListOfColumns columns = (null != previous ? previous(map) : null) ?? new ListOfColumns();
                if (map == relationshipMap)
                    {
                    columns.AddRange(m_sourceMap.Instance.ID.Columns);
                    columns.AddRange(m_targetMap.Instance.ID.Columns);
                    }
                return columns;
                };
            try
                {
                return build();
                }
            finally
                {
                m_sqlBuilder.AdditionalColumnsDelegate = previous;
                }
        }

        protected override StatementAndParams GetStatementAndParams
        {
            get { return WithEndIDColumns(() => base.GetStatementAndParams); }
        }

        protected override void FillExpectedColumns()
        {
            WithEndIDColumns(() => { base.FillExpectedColumns(); return true; });
        }

        /// <summary>The end's ID from its columns, read among the standard columns or, when not there, the extended ones.</summary>
        private object ReadEndID(string name, MultiFieldMap key, SQLInstance instance)
        {
            if (key.Columns.Count == 1 && m_expectedStdColumns.IndexOf(key.Columns[0]) < 0 && instance.ExtraColumns.ContainsKey(key.Columns[0].FullName))
                return instance.ExtraColumns[key.Columns[0].FullName];
            return GetValues(name, key);
        }

        protected override SQLInstance CreateNewInstance()
        {
            return new SQLRelationshipInstance();
        }

        protected override SQLInstance GetNextSQLInstance()
        {
            SQLRelationshipInstance instance = base.GetNextSQLInstance() as SQLRelationshipInstance;
            if (null == instance)
                throw new SQLPersistenceProviderException(string.Format(System.Globalization.CultureInfo.InvariantCulture,
                    LocalizedStrings.CastingOfSQLInstance0ToSQLRelationshipInstanceHasFailed, m_classMap.ECClassName));
            ECRelationshipMap relationshipMap = (ECRelationshipMap)m_classMap;
            instance.Source.ID = ReadEndID("SourceKey", ReadsEndIDs ? m_sourceMap.Instance.ID : SQLBuilderHelper.GetSourceKey(relationshipMap, m_sourceMap), instance);
            instance.Source.ClassName = m_sourceMap.ECClassName;
            instance.Source.SchemaName = m_sourceMap.SchemaName;
            instance.Target.ID = ReadEndID("TargetKey", ReadsEndIDs ? m_targetMap.Instance.ID : SQLBuilderHelper.GetTargetKey(relationshipMap, m_targetMap), instance);
            instance.Target.ClassName = m_targetMap.ECClassName;
            instance.Target.SchemaName = m_targetMap.SchemaName;
            return instance;
        }
    }
}
