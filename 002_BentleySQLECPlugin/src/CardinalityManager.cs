/*
 * Enforces upper cardinality limits of 1 while relationship instances are loaded, remembering
 * across calls which instance ends already carry a relationship of a given class. Each
 * CheckCardinality call first wires the relationship's Source and Target according to direction.
 * It then tests and records keys in one dictionary, so the outcome depends on every earlier call
 * made on the same object.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
{
    internal class CardinalityManager
    {
        /// <summary>
        /// Keys are (instance ID, relationship class name) pairs; the stored value is never read,
        /// only whether a key is present matters.
        /// </summary>
        private Dictionary<KeyValuePair<string, string>, int> m_loadedDescriptors = new Dictionary<KeyValuePair<string, string>, int>();

        internal void CheckCardinality(IECInstance root, IECRelationshipInstance relationship, IECInstance child, bool isForward)
        {
            var relationshipClass = (IECRelationshipClass)relationship.ClassDefinition;
            
            IECRelationshipCardinality sourceCardinality, targetCardinality;

            if (isForward)
            {
                relationship.Source = root;
                relationship.Target = child;
                sourceCardinality = relationshipClass.Source.Cardinality;
                targetCardinality = relationshipClass.Target.Cardinality;
            }
            else
            {
                relationship.Source = child;
                relationship.Target = root;
                // When reversed, the variables follow the root: in both branches sourceCardinality
                // is the root's end and targetCardinality the child's end.
                targetCardinality = relationshipClass.Source.Cardinality;
                sourceCardinality = relationshipClass.Target.Cardinality;
            }

            var sourceDescriptorKey = new KeyValuePair<string, string>(root.InstanceId, relationship.ClassDefinition.Name);
            var targetDescriptorKey = new KeyValuePair<string, string>(child.InstanceId, relationship.ClassDefinition.Name);

            // Example: Source upper limit 1, forward, root A with child X records (X, class); a
            // later call with root B and child X throws, and so does a repeated A–X pair.
            if ((sourceCardinality.UpperLimit == 1) && m_loadedDescriptors.ContainsKey(targetDescriptorKey)
                || (targetCardinality.UpperLimit == 1) && m_loadedDescriptors.ContainsKey(sourceDescriptorKey))
            {
                throw new Exception(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.CardinalityCheckFailureRelationship0HasCardinalityConstraint1OnSourceClassWhileThereAreMoreThanOneRelationshipInstanceInDatabase,
                                                  relationshipClass.Name));
            }

            if (sourceCardinality.UpperLimit == 1)
            {
                m_loadedDescriptors[targetDescriptorKey] = 1;
            }

            if (targetCardinality.UpperLimit == 1)
            {
                m_loadedDescriptors[sourceDescriptorKey] = 1;
            }
        }
    }
}
