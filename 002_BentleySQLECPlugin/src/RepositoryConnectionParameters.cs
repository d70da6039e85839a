using Bentley.EC.DBStructure;
using Bentley.EC.Persistence;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Parameters for SQLPlugin Repository Connection.
    /// </summary>
    [System.CLSCompliant (false)]
    public class RepositoryConnectionParameters
        {
        /// <summary>
        /// Schema located by the mapping's full schema name.
        /// </summary>
        public IECSchema ECSchema;

        /// <summary>
        /// A SchemaMapping
        /// </summary>
        public ECSchemaMap ECSchemaMap;

        /// <summary>
        /// Database collection filled while the mapping was loaded.
        /// </summary>
        public DatabaseCollection Databases;

        /// <summary>
        /// A connection string
        /// </summary>
        public string[] ConnectionStrings;
        }
    }
