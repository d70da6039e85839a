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
            instance.Source.ID = GetValues("SourceKey", SQLBuilderHelper.GetSourceKey(relationshipMap, m_sourceMap));
            instance.Source.ClassName = m_sourceMap.ECClassName;
            instance.Source.SchemaName = m_sourceMap.SchemaName;
            instance.Target.ID = GetValues("TargetKey", SQLBuilderHelper.GetTargetKey(relationshipMap, m_targetMap));
            instance.Target.ClassName = m_targetMap.ECClassName;
            instance.Target.SchemaName = m_targetMap.SchemaName;
            return instance;
        }
    }
}
