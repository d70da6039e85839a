// Stand-in for the maker's EC framework (Bentley.ECObjects.Instance): an instance's enabler, the instances a
// walk has visited, and the differences between two instances.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using Bentley.Collections;
using Bentley.ECObjects.Schema;

namespace Bentley.ECObjects.Instance
{
    /// <summary>Something with a name and a label (an instance's enabler).</summary>
    public interface IECNamed
    {
        string Name { get; }
        string DisplayLabel { get; }
    }

    /// <summary>Remembers which instances a walk over related instances has visited.</summary>
    public class ProcessedInstanceTracker
    {
        private readonly HashSet<IECInstance> m_processed = new HashSet<IECInstance>();

        public bool IsProcessed(IECInstance instance)
        {
            return m_processed.Contains(instance);
        }

        public void MarkProcessed(IECInstance instance)
        {
            m_processed.Add(instance);
        }
    }

    public class PropertyValueDifference
    {
        public PropertyValueDifference(string accessString, object oldValue, object newValue)
        {
            AccessString = accessString;
            OldValue = oldValue;
            NewValue = newValue;
        }

        public string AccessString { get; private set; }
        public object OldValue { get; private set; }
        public object NewValue { get; private set; }
    }

    /// <summary>The property values in which two instances of a class differ.</summary>
    public static class ECInstanceDifferences
    {
        public class DifferenceList : List<string>
        {
            public bool Includes(string accessString)
            {
                return Contains(accessString);
            }

            public IList<PropertyValueDifference> GetPropertyValueDifferences(IECInstance oldInstance, IECInstance newInstance, object context, bool includeNulls)
            {
                List<PropertyValueDifference> differences = new List<PropertyValueDifference>();
                foreach (string accessString in this)
                {
                    IECPropertyValue oldValue = oldInstance.FindPropertyValue(accessString, includeNulls, false, false);
                    IECPropertyValue newValue = newInstance.FindPropertyValue(accessString, includeNulls, false, false);
                    differences.Add(new PropertyValueDifference(accessString, oldValue == null ? null : oldValue.NativeValue, newValue == null ? null : newValue.NativeValue));
                }
                return differences;
            }
        }

        public static DifferenceList GetInstanceDifferences(IECInstance oldInstance, IECInstance newInstance)
        {
            DifferenceList list = new DifferenceList();
            foreach (IECProperty property in newInstance.ClassDefinition)
            {
                IECPropertyValue oldValue = oldInstance.FindPropertyValue(property.Name, false, false, false);
                IECPropertyValue newValue = newInstance.FindPropertyValue(property.Name, false, false, false);
                if (!Equals(oldValue == null ? null : oldValue.NativeValue, newValue == null ? null : newValue.NativeValue))
                    list.Add(property.Name);
            }
            return list;
        }
    }
}

