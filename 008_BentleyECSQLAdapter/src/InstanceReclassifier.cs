using System;
using System.Collections.Generic;
using System.Globalization;
using Bentley.EC.SchemaMapping;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>
    /// Picks, for a row read through a polymorphic map, the member class map whose constant columns the
    /// row's values satisfy.
    /// </summary>
    internal static class InstanceReclassifier
    {
        /// <summary>The fitting class map; null when none fits.</summary>
        public static ECClassMap GetBestSuitableClassMap(SQLPersistenceProvider provider, ECPolymorphicClassMap polymorphicClassMap,
            Dictionary<string, object> classSpecificationColumnValues)
        {
            List<ECClassMap> applicable = new List<ECClassMap>();
            foreach (ECClassMap classMap in polymorphicClassMap.ClassMaps)
            {
                bool fits = true;
                foreach (KeyValuePair<string, ClassSpecificationColumn> constant in classMap.ConstantColumns)
                {
                    object value;
                    classSpecificationColumnValues.TryGetValue(constant.Key, out value);
                    if (!Satisfies(value, constant.Value))
                    {
                        fits = false;
                        break;
                    }
                }
                if (fits)
                    applicable.Add(classMap);
            }
            if (applicable.Count <= 1)
                return applicable.Count == 1 ? applicable[0] : null;
            if (null != provider.MappingConflictResolutionDelegate)
                return provider.MappingConflictResolutionDelegate(applicable, classSpecificationColumnValues);
            if (SQLConfig.FailOnMappingConflict)
            {
                List<string> names = applicable.ConvertAll(m => m.ECClassName);
                throw new SQLPersistenceProviderException(
                    LocalizedStrings.SeveralMappingsAreApplicableForRetrievedInstanceItLooksLikeFollowingMappingsArePracticallyIdenticalAndShouldBeCorrected
                    + " " + string.Join(", ", names.ToArray()) + ". "
                    + LocalizedStrings.ThereIsAnotherWayToResolveThisConflictInTheUpperLayerPluginSetSqlPersistenceProviderMappingConflictResolutionDelegateDelegate);
            }
            return applicable[0];
        }

        private static bool Satisfies(object value, ClassSpecificationColumn constant)
        {
            bool isNull = null == value || value is DBNull;
            string text = isNull ? null : Convert.ToString(value, CultureInfo.InvariantCulture);
            switch (constant.ComparisonOperation)
            {
                case ValueComparisonOperation.IS_NULL:
                    return isNull;
                case ValueComparisonOperation.IS_NOT_NULL:
                    return !isNull;
                case ValueComparisonOperation.EQUAL:
                    return !isNull && text == constant.Value;
                case ValueComparisonOperation.NOT_EQUAL:
                    return !isNull && text != constant.Value;
                case ValueComparisonOperation.ANY_OF:
                    return !isNull && Array.IndexOf(constant.Value.Split(','), text) >= 0;
                case ValueComparisonOperation.NONE_OF:
                    return !isNull && Array.IndexOf(constant.Value.Split(','), text) < 0;
                default:
                    // LIKE and the ordering operators are left to the database's own condition on the map.
                    return !isNull;
            }
        }
    }
}
