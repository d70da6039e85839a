/*
 * Provides a single session registry for the plugin: a subclass of SQLSessionRegistry that adds no
 * members and is reached only through a lazily created static instance.
 */
using Bentley.ECPlugins.SQL;

using Bentley.Logging;
using System.Data.SqlClient;
using Bentley.ECSqlPersistence.Common;
using Bentley.ECPlugins.Common;
using Bentley.ECPlugins.Common.LinkTableNavigation;
using Bentley.Management.Settings;
using Bentley.Exceptions;
using Bentley.ECObjects.Schema;
using Bentley.ECPlugins.SQL.EnterpriseProvider.ECObjects;
using Bentley.ECPlugins.SQL.LoB.XmlStandardProvider.Metadata;
using Bentley.ECPlugins.SQL.LoB.XmlStandardProvider;
using Bentley.ECPlugins.SQL.EnterpriseProvider;
using Bentley.ECPlugins.SQL.Common.Metadata;
using Bentley.ECPlugins.SQL.Common;
using Bentley.ECPlugins.SQL.ECObjects;
using Bentley.ECPlugins.SQL.Metadata;

namespace Bentley.SQLECPlugin
{
    internal class SessionRegistry : SQLSessionRegistry
    {
        /// <summary>
        /// Private, so outside code can get a registry only through Instance.
        /// </summary>
        private SessionRegistry()
        {
        }

        private static SessionRegistry _instance;

        public static SessionRegistry Instance
        {
            get
            {
                // Built on first read; later reads return the same object.
                if (_instance == null)
                {
                    _instance = new SessionRegistry();
                }

                return _instance;
            }
        }
    }
}
