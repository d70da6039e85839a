/*
 * Indexes loaded EC instances by class and then by instance ID, so a hierarchy level can hand back
 * the IDs of each class and fetch a specific instance later. AddInstanceDescriptor fills the
 * two-level dictionary. GetInstanceIDs and GetInstance read it and throw ArgumentException for a
 * class or ID that was never added.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
{
    internal class InstanceDescriptors : Dictionary<object, IECInstance>
    {
        
    }

    internal class HierarchyLevelDescriptor
    {
        private Dictionary<IECClass, InstanceDescriptors> m_classDescriptors = new Dictionary<IECClass, InstanceDescriptors>();

        /// <summary>
        /// This is the dictionary's live key collection, not a copy, so it reflects later
        /// additions.
        /// </summary>
        internal ICollection<IECClass> Classes
        {
            get
            {
                return m_classDescriptors.Keys;
            }
        }

        internal void AddInstanceDescriptor(IECInstance ecInstance, object instanceID)
        {
            var classDefinition = ecInstance.ClassDefinition;

            if (!m_classDescriptors.TryGetValue(classDefinition, out var descriptors))
            {
                descriptors = new InstanceDescriptors();
                m_classDescriptors.Add(classDefinition, descriptors);
            }

            // The first instance added under an ID wins; later ones with the same ID are ignored.
            if (!descriptors.ContainsKey(instanceID))
            {
                descriptors.Add(instanceID, ecInstance);
            }
        }

        internal IECInstance GetInstance(IECClass ecClass, object instanceID)
        {

            if (!m_classDescriptors.TryGetValue(ecClass, out var descriptors))
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ThereIsNoDescriptorFor0Class, ecClass.Name));

            if (!descriptors.TryGetValue(instanceID, out var instance))
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ThereIsNoDescriptorFor0ClassWithID1, ecClass.Name, instanceID));

            return instance;
        }

        internal object[] GetInstanceIDs(IECClass ecClass)
        {
            if (!m_classDescriptors.TryGetValue(ecClass, out var descriptors))
                throw new ArgumentException(string.Format(CultureInfo.InvariantCulture, LocalizedStrings.ThereIsNoDescriptorFor0Class, ecClass.Name));

            // The IDs are returned as a copy, so callers may modify the array; their order follows
            // the dictionary's key enumeration.
            var instanceIDs = new object[descriptors.Count];
            descriptors.Keys.CopyTo(instanceIDs, 0);
            
            return instanceIDs;
        }
    }
}
