#region Using directives

using System.Collections.Generic;

#endregion

namespace Bentley.SQLECPlugin
{
    /// <summary>
    /// Keys of resulting values in ConnectionInfo returned by SQLPlugin's <see cref="Bentley.SQLECPlugin.SimpleSQLECPlugin.ValidateAndGetConnectionInfo(ECSystem.Repository.RepositoryConnection,ECSystem.Repository.ConnectionStatus,Dictionary{string,string})"/> and <see cref="Bentley.SQLECPlugin.SimpleSQLECPlugin.GetConnectionInfo(ECSystem.Repository.RepositoryConnection,ECSystem.Repository.ConnectionStatus)"/> methods.
    /// </summary>
    public class ConnectionInfoFields
    {
        /// <summary>
        /// The key of schema name.
        /// </summary>
        public const string Schema = "Schema";

        /// <summary>
        /// The display name of schema key.
        /// </summary>
        public static readonly string SchemaDisplayName = LocalizedStrings.Schema;

        /// <summary>
        /// The key of schema's application name.
        /// </summary>
        public const string Application = "Application";

        /// <summary>
        /// Localized display name for the Application key.
        /// </summary>
        public static readonly string ApplicationDisplayName = LocalizedStrings.Application;

        /// <summary>
        /// The key of schema's mapping name.
        /// </summary>
        public const string Mapping = "Mapping";

        /// <summary>
        /// Localized display name for the Mapping key.
        /// </summary>
        public static readonly string MappingDisplayName = LocalizedStrings.Mapping;

        /// <summary>
        /// The key of connection string of primary connection.
        /// </summary>
        public const string ConnectionString = "ConnectionString";

        /// <summary>
        /// Localized display name for the ConnectionString key.
        /// </summary>
        public static readonly string ConnectionStringDisplayName = LocalizedStrings.ConnectionString;

        /// <summary>
        /// The key of connections strings for RepositoryConnection in dictionary containing all of them.
        /// </summary>
        public const string ConnectionStrings = "ConnectionStrings";

        /// <summary>
        /// Localized display name for the ConnectionStrings key.
        /// </summary>
        public static readonly string ConnectionStringsDisplayName = LocalizedStrings.ConnectionStrings;

        /// <summary>
        /// Protected so that the class serves only as a holder of constants, while still allowing
        /// derivation.
        /// </summary>
        protected ConnectionInfoFields()
        {
        }
    }
}
