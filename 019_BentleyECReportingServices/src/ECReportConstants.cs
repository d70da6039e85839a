namespace Bentley.EC.ReportingServices
{
    /// <summary>
    ///   A set of useful constants for working with the ECReport
    /// </summary>
    abstract class ECReportConstants
    {
        public const string PLUGIN_DISPLAY_NAME = "ECReportNavigation Plugin";
        public const string ECREPORT_PLUGINID_KEY = "ECREPORT_PLUGINID_KEY";
        /// <summary>
        /// This ID matches the namespace that the plug-in's types are declared in.
        /// </summary>
        public const string ECREPORT_PLUGINID = "Bentley.EC.ReportingServices";
        public const string ECREPORT_CONTENTGROUPRENDRER_INSTANCE_EDITOR = "ReportingServices.ECReportInstanceEditor";


    }
}
