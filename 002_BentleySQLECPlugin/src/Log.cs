/*
 * Creates one shared logger named by the plugin identifier when the class initializes, and exposes
 * it through Logger.
 */
using Bentley.Logging;
using Bentley.ECSystem.Logging;

namespace Bentley.SQLECPlugin
{
    internal static class Log 
    {
        #region Static    
        static ILogger s_log = Bentley.ECSystem.Logging.LoggerManager.CreateLogger(Constants.ECPluginID);

        internal static ILogger Logger
        {
            get { return s_log; }
        }
        #endregion
    }
}
