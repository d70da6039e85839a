using System;

using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence.Interop;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Server;
using Bentley.EC.SQLAdapter;
using Bentley.ECObjects.Schema;

namespace Bentley.SQLECPlugin
{
    /// <summary>
    /// Represents a session of communication between Bentley Repository Server and SQL database (using SQL ECPlugin).
    /// </summary>
    /// <seealso cref="Bentley.SQLECPlugin.SQLSessionRegistry"/>
    /// <seealso cref="Bentley.EC.SQLAdapter.SQLPersistenceProvider"/>
    [CLSCompliant(false)]
    public class SQLSession : IDisposable
    {
        /// <summary>
        /// Set only by SQLSessionRegistry.Register; it stays null while the session is
        /// unregistered.
        /// </summary>
        private RepositoryConnection _connection = null;

        protected SQLPersistenceProvider _sqlPersistenceProvider;
        protected IECSchema _schema;
        protected PolymorphismHelper _polymorphismHelper;
        private readonly ISQLInstanceConverter _instanceConverter;
        /// <summary>
        /// A fresh identity per session object. It is the key stored on the connection and in the
        /// registry.
        /// </summary>
        private readonly Guid _id = Guid.NewGuid();

        /// <summary>
        /// Initializes a new instance of the <see cref="SQLSession"/> class for SQLPlugin's automatic construction.
        /// </summary>
        protected SQLSession()
        {

        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SQLSession"/> class by explicit specification of its components.
        /// </summary>
        /// <param name="schema">The schema.</param>
        /// <param name="sqlPersistenceProvider">The that controls connection to the underlying database (both reading and writing).</param>
        /// <param name="instanceConverter">The converter of EC instances from ADO.NET data records.</param>
        /// <param name="polymorphismHelper">The helper that controls polymorphism behaviour.</param>
        public SQLSession(IECSchema schema,
                          SQLPersistenceProvider sqlPersistenceProvider,
                          ISQLInstanceConverter instanceConverter,
                          PolymorphismHelper polymorphismHelper)
        {
            // polymorphismHelper and instanceConverter are not checked and may be null.
            if (schema == null)
                throw new ArgumentNullException("schema");

            if (sqlPersistenceProvider == null)
                throw new ArgumentNullException("sqlPersistenceProvider");

            _schema = schema;
            _sqlPersistenceProvider = sqlPersistenceProvider;
            _polymorphismHelper = polymorphismHelper;
            _instanceConverter = instanceConverter;
        }

        /// <summary>
        /// Performs application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public virtual void Dispose()
        {
            // Disposing the session also disposes the provider it was given, so the provider must
            // not be shared with other sessions. A session built with the protected constructor
            // has no provider unless a subclass sets one.
            _sqlPersistenceProvider.Dispose();
        }

        /// <summary>
        /// Gets the ID of the session.
        /// </summary>
        /// <value>The ID of the session.</value>
        public Guid ID
        {
            get
            {
                return _id;
            }
        }

        /// <summary>
        /// Gets the server-side connection.
        /// </summary>
        /// <value>The connection.</value>
        public RepositoryConnection Connection
        {
            get { return _connection; }
            internal set { _connection = value; }
        }

        /// <summary>
        /// Gets the SQL persistence provider.
        /// </summary>
        /// <value>The SQL persistence provider.</value>
        public SQLPersistenceProvider SQLPersistenceProvider
        {
            get { return _sqlPersistenceProvider; }
        }

        /// <summary>
        /// Gets the schema.
        /// </summary>
        /// <value>The schema.</value>
        public IECSchema Schema
        {
            get
            {
                return _schema;
            }
        }

        /// <summary>
        /// Gets the polymorphism helper.
        /// </summary>
        /// <value>The polymorphism helper.</value>
        public PolymorphismHelper PolymorphismHelper
        {
            get
            {
                return _polymorphismHelper;
            }
        }

        /// <summary>
        /// The converter is supplied only through the public constructor; otherwise it is null.
        /// </summary>
        public ISQLInstanceConverter InstanceConverter
        {
            get { return _instanceConverter; }
        }
    }
}
