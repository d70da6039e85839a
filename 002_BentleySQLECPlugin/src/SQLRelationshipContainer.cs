/*
 * Groups loaded SQL relationship instances by the class of their target and then by target
 * instance ID, keeping every relationship that points at the same target. Add builds both levels
 * on demand. The getters throw ArgumentException for a target class that was never added, so
 * TargetClasses or IsEmpty tells which classes can be asked for.
 */
using System;
using System.Collections.Generic;
using Bentley.ECObjects.Schema;
using System.Globalization;

namespace Bentley.SQLECPlugin
{
    /// <summary>
    /// Maps each target instance ID to the relationship instances ending at it.
    /// </summary>
    internal class RelationshipsToTarget : Dictionary<object, List<EC.SQLAdapter.SQLRelationshipInstance>>
    {

    }

    internal class SQLRelationshipContainer
    {
        private readonly Dictionary<IECClass, RelationshipsToTarget> m_relationshipInstances = new Dictionary<IECClass, RelationshipsToTarget>();

        internal void Add(IECClass targetClass, object targetInstanceID, EC.SQLAdapter.SQLRelationshipInstance sqlRelationshipInstance)
        {
            if (!m_relationshipInstances.TryGetValue(targetClass, out var targetDescriptors))
            {
                targetDescriptors = new RelationshipsToTarget();
                m_relationshipInstances.Add(targetClass, targetDescriptors);
            }

            if (!targetDescriptors.TryGetValue(targetInstanceID, out var relationships))
            {
                relationships = new List<EC.SQLAdapter.SQLRelationshipInstance>();
                targetDescriptors.Add(targetInstanceID, relationships);
            }

            // Instances are appended without a duplicate check, so adding the same relationship
            // twice stores it twice; each stored ID has at least one entry.
            relationships.Add(sqlRelationshipInstance);
        }

        internal object[] GetTargetInstanceIDs(IECClass targetClass)
        {
            if (!m_relationshipInstances.TryGetValue(targetClass, out var targetDescriptors))
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ThereAreNoRelationshipsTo0Class, targetClass.Name));

            // The IDs are returned as a copy, and their order follows the dictionary's key
            // enumeration.
            var targetIndexes = new object[targetDescriptors.Count];
            targetDescriptors.Keys.CopyTo(targetIndexes, 0);

            return targetIndexes;
        }
        
        internal RelationshipsToTarget GetRelationshipsToTarget(IECClass targetClass)
        {
            if (!m_relationshipInstances.TryGetValue(targetClass, out var targetDescriptors))
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ThereAreNoRelationshipsTo0Class, targetClass.Name));

            // Returns the live inner dictionary, not a copy.
            return targetDescriptors;
        }

        internal bool IsEmpty
        {
            get { return m_relationshipInstances.Count == 0; }
        }

        internal ICollection<IECClass> TargetClasses
        {
            get { return m_relationshipInstances.Keys; }
        }

        
    }
}
