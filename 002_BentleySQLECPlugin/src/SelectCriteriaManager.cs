/*
 * Trims an EC instance in place so that only the properties named by a select criteria keep their
 * values.
 */
using System;
using System.Collections.Generic;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence.Query;

namespace Bentley.SQLECPlugin
{
    internal static class SelectCriteriaManager
    {
        public static void ApplySelectClause(IECInstance instance, SelectCriteria selectCriteria)
        {
            if (instance == null)
            {
                throw new ArgumentNullException("instance", "Instance for property filtering shouldn't be null");
            }

            if (selectCriteria == null)
            {
                throw new ArgumentNullException("selectCriteria", "Select criteria shouldn't be null");
            }

            // When SelectAllProperties is set, the instance is left untouched; otherwise an empty
            // selection removes every value.
            if (!selectCriteria.SelectAllProperties)
            {
                var visibleProperties = new List<string>();
                foreach (IECProperty property in selectCriteria.SelectedProperties)
                {
                    visibleProperties.Add(property.Name);
                }
                // Values to drop are gathered first and removed in a second loop, so the instance
                // is not changed while it is being enumerated.
                var invisibleValues = new List<IECPropertyValue>();
                foreach (IECPropertyValue propertyValue in instance)
                {
                    // Properties are matched by name, with ordinal, case-sensitive string
                    // comparison.
                    if (!visibleProperties.Contains(propertyValue.Property.Name))
                        invisibleValues.Add(propertyValue);
                }
                foreach (IECPropertyValue invisibleProperty in invisibleValues)
                    instance.RemoveValue(invisibleProperty);
            }
        }
    }
}
