using System;
using System.Configuration;

namespace Bentley.EC.SQLAdapter
{
    /// <summary>Contain Read on the Configuration.</summary>
    internal static class SQLConfig
    {
        #region private constants
        private const string m_enablePolymorphicOptimizationKey = "EnablePolymorphicOptimization";
        private const string m_failOnMappingConflictKey = "FailOnMappingConflict";
        #endregion

        #region public properties

        /// <summary>Gets a value indicating whether the polymorphic query optimization is enabled.</summary>
        public static bool EnablePolymorphicOptimization
        {
            get
            {
                string value = ConfigurationManager.AppSettings[m_enablePolymorphicOptimizationKey];
                bool r;
                // A missing or unparsable setting falls back to true, so the optimization is on
                // unless explicitly set to false.
                if ( value != null && Boolean.TryParse (value, out r))
                    return r;
                return true;
            }
        }
        /// <summary>Indicates whether to fail on conflicts in the schema mapping.</summary>
        public static bool FailOnMappingConflict
        {
            get
            {
                string value = ConfigurationManager.AppSettings[m_failOnMappingConflictKey];
                bool r;
                // As above, anything but a parsable "false" leaves failing on conflicts turned on.
                if(value != null && Boolean.TryParse(value, out r))
                    return r;
                return true;
            }
        }
        #endregion
    }
}
