using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Repository;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Builds a query for a specific plugin.
    /// </summary>
    public interface ICustomQueryBuilder
        {
        /// <summary>
        /// Gets the id of the plugin the builder is meant for.
        /// </summary>
        string ECPluginID
            {
            get;
            }

        /// <summary>
        /// Gets whether a connection is required to build the query.
        /// </summary>
        bool RequiresConnection
            {
            // When this is false, BuildQuery must not rely on the connection argument to produce
            // its query.
            get;
            }

        /// <summary>
        /// Builds the query for the given connection.
        /// </summary>
        /// <param name="connection">Repository connection</param>
        /// <returns>The query</returns>
        ECQuery BuildQuery (RepositoryConnection connection);
        }
    }
