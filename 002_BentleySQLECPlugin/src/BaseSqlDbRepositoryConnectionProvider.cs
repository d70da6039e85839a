/*
 * Opens, tracks and closes EC repository connections backed by a SQL persistence provider. Open
 * first runs Initialize, which checks the connection fields, matches the requested location
 * against the connection string, loads the mapping and locates the schema. It then builds a
 * SQLSession through CreateSQLSession and registers it in ECPluginSessionRegistry against a new
 * RepositoryConnection. That registry is the state shared by the other members: Close, GetState
 * and both GetOpenConnections overloads all find sessions through it. The policy methods report
 * Openable when that assertion is requested.
 */
using System;
using System.Collections.Generic;
using Bentley.Collections;
using Bentley.EC.DBStructure;
using Bentley.EC.Persistence;
using Bentley.EC.Plugin;
using Bentley.EC.PolymorphismSupportInterfaces;
using Bentley.EC.SQLAdapter;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Query;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.XML;
using Bentley.ECSystem;
using Bentley.ECSystem.Query;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.Exceptions;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// RepositoryConnectionProvider based on a SQL persistence provider
    /// </summary>
    [CLSCompliant (false)]
    public class BaseSqlDbRepositoryConnectionProvider : RepositoryConnectionProvider
        {
        /// <summary>
        /// Plugin ID used in the exceptions Initialize throws, in all three ID slots of
        /// GetIdentifier and in the plugin comparison in GetRepositoryPolicy, so overriding it
        /// changes all of them together.
        /// </summary>
        protected virtual string ECPluginID
            {
            get
                {
                return "Bentley.SQLECPlugin";
                }
            }

        /// <summary>
        /// Supplies the display name that GetECPluginIdentifier pairs with ECPluginID; the session
        /// argument is not used here but is passed on to overrides.
        /// </summary>
        protected virtual string GetECPluginDisplayName (ECSession session)
            {
            return Constants.ECPluginDisplayName;
            }

        /// <summary>
        /// Open, Close, GetState and both GetOpenConnections overloads all use this registry, so an
        /// override redirects every one of them at once; by default they share
        /// SessionRegistry.Instance.
        /// </summary>
        protected virtual SQLSessionRegistry ECPluginSessionRegistry
            {
            get
                {
                return SessionRegistry.Instance;
                }
            }

        /// <summary>
        /// Turns the parameters built by Initialize into a live session. The same converter
        /// instance goes to both the persistence provider and the session, so both convert
        /// instances the same way. The persistence provider receives the databases that the mapping
        /// load filled and the connection strings.
        /// </summary>
        protected virtual SQLSession CreateSQLSession (RepositoryConnectionParameters parameters)
            {
            var polymorphismHelper = new PolymorphismHelper (parameters.ECSchema, parameters.ECSchemaMap);
            ISQLInstanceConverter SQLInstanceConverter = new SQLInstanceConverter (parameters.ECSchema);
            var sqlPersistenceProvider = new SQLPersistenceProvider (parameters.ECSchemaMap, SQLInstanceConverter, parameters.Databases, parameters.ConnectionStrings);

            return new SQLSession (parameters.ECSchema, sqlPersistenceProvider, SQLInstanceConverter, polymorphismHelper);
            }

        /// <summary>
        /// Derives the lowercased location from the connection string and tests whether the
        /// case-folded requested location contains it. Example: "Server=DB1;Database=Sales" gives
        /// "db1:sales", and a location of "Repo@DB1:Sales" contains it, so the check passes. A
        /// connection string with none of the recognised keys gives an empty string, which any
        /// location contains.
        /// </summary>
        protected virtual bool CheckLocation (string connectionString, string location)
            {
            string targetLocation = LocationBuilder.BuildLocation (connectionString);

            return location.ToLower (System.Globalization.CultureInfo.InvariantCulture).Contains (targetLocation);
            }

        /// <summary>
        /// Describes the connection fields needed to open a repository.
        /// </summary>
        /// <param name="session"></param>
        /// <param name="includeValues"></param>
        /// <param name="extendedParameters"></param>
        /// <returns>a ConnectionFormatInfo object listing the connection fields</returns>
        public override ConnectionFormatInfo GetConnectionFormat (ECSession session, bool includeValues,
                                                                  IExtendedParameters extendedParameters)
            {
            // The four field IDs must match the names Initialize reads with GetFieldValue.
            // Initialize also accepts a "ConnectionStrings" field, which is not listed here.
            // includeValues is ignored, so no values are filled in.
            var connectionFormat = new ConnectionFormatInfo();
            connectionFormat.Fields = new ConnectionFormatFieldInfo[4];
            connectionFormat.Fields[0] = new ConnectionFormatFieldInfo();
            connectionFormat.Fields[0].ID = "Schema";
            connectionFormat.Fields[0].DisplayName = ConnectionInfoFields.SchemaDisplayName;
            connectionFormat.Fields[1] = new ConnectionFormatFieldInfo();
            connectionFormat.Fields[1].ID = "Application";
            connectionFormat.Fields[1].DisplayName = ConnectionInfoFields.ApplicationDisplayName;
            connectionFormat.Fields[2] = new ConnectionFormatFieldInfo();
            connectionFormat.Fields[2].ID = "Mapping";
            connectionFormat.Fields[2].DisplayName = ConnectionInfoFields.MappingDisplayName;
            connectionFormat.Fields[3] = new ConnectionFormatFieldInfo();
            connectionFormat.Fields[3].ID = "ConnectionString";
            connectionFormat.Fields[3].DisplayName = ConnectionInfoFields.ConnectionStringDisplayName;

            return connectionFormat;
            }

        /// <summary>
        /// Creating SQL session parameters based on given connection information
        /// </summary>
        /// <param name="session"></param>
        /// <param name="location"></param>
        /// <param name="connectionInfo"></param>
        /// <param name="extendedParameters"></param>
        /// <returns>SQL session parameters</returns>
        protected virtual RepositoryConnectionParameters Initialize (ECSession session, string location,
                                                                     ConnectionInfo connectionInfo,
                                                                     IExtendedParameters extendedParameters)
            {
            // Arguments are checked before anything else, so a null session or connectionInfo, or
            // an empty location, fails before any field is read or logged.
            if (session == null)
                {
                throw ThrowingPolicy.Apply (new ArgumentNullException ("session"));
                }

            if (connectionInfo == null)
                {
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connectionInfo"));
                }

            if (string.IsNullOrEmpty (location))
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    LocalizedStrings.LocationForSQLPluginIsNotSet));
                }

            // Field values are read by the same IDs that GetConnectionFormat advertises.
            string schemaFullName = connectionInfo.GetFieldValue ("Schema");
            string application = connectionInfo.GetFieldValue ("Application");
            string mapping = connectionInfo.GetFieldValue ("Mapping");

            // Debug output logs the location, schema, application and mapping values; the
            // connection string is only reported as set or unset.
            Log.Logger.debug ("RepositoryConnectionProvider.Initialize begin");
            Log.Logger.debug ("location = " + location);
            Log.Logger.debug ("schema = " + schemaFullName);
            Log.Logger.debug ("application = " + application);
            Log.Logger.debug ("mapping = " + mapping);

            string connectionString;
            // If a "ConnectionStrings" field exists, it wins even when its value is empty. In that
            // case the empty-value check below rejects it, and "ConnectionString" is not tried.
            if (null != connectionInfo.GetField ("ConnectionStrings"))
                {
                connectionString = connectionInfo.GetFieldValue ("ConnectionStrings");
                }
            else
                {
                connectionString = connectionInfo.GetFieldValue ("ConnectionString");
                }

            Log.Logger.debug ("connectionString is set = " + !string.IsNullOrEmpty (connectionString));

            // The four values are checked in this order, so only the first missing one is
            // reported, each as an InvalidConnectionInfoException tagged with ECPluginID.
            if (string.IsNullOrEmpty (schemaFullName))
                {
                throw ThrowingPolicy.Apply (new InvalidConnectionInfoException (ECPluginID,
                                                                                LocalizedStrings.
                                                                                    AuthenticationFailedSchemaIsNotSpecified));
                }

            if (string.IsNullOrEmpty (application))
                {
                throw ThrowingPolicy.Apply (new InvalidConnectionInfoException (ECPluginID,
                                                                                LocalizedStrings.
                                                                                    AuthenticationFailedApplicationIsNotSpecified));
                }

            if (string.IsNullOrEmpty (mapping))
                {
                throw ThrowingPolicy.Apply (new InvalidConnectionInfoException (ECPluginID,
                                                                                LocalizedStrings.
                                                                                    AuthenticationFailedMappingIsNotSpecified));
                }

            if (string.IsNullOrEmpty (connectionString))
                {
                throw ThrowingPolicy.Apply (new InvalidConnectionInfoException (ECPluginID,
                                                                                LocalizedStrings.
                                                                                    AuthenticationFailedConnectionStringIsNotSpecified));
                }

            // The location comparison uses the connection string before environment variables are
            // expanded. A %VAR% reference is therefore compared literally against the location.
            if (!CheckLocation (connectionString, location))
                {
                throw ThrowingPolicy.Apply (
                    new LocationNotFoundException (
                        ECPluginID,
                        location,
                        LocalizedStrings.
                            OverrideBaseSqlDbRepositoryConnectionProviderCheckLocationToModifyLocationValidation));
                }

            // Only the expanded string is stored in the returned parameters and reaches the
            // persistence provider.
            connectionString = Environment.ExpandEnvironmentVariables (connectionString);

            // LoadMapping fills this collection, and CreateSQLSession later hands it to the
            // persistence provider.
            var databases = new DatabaseCollection();

            ECSchemaMap schemaMap;
            try
                {
                // Any exception from the mapping load is rewrapped as FailedToOpenException
                // carrying its message. The trailing numbers 5 to 11 across this method and Open
                // differ for each failure point, so callers can tell which step failed.
                MappingManager.Instance.LoadMapping (mapping, out schemaMap, databases);
                }
            catch (Exception e) //3rd party API throws Exception not magic enough to produce specific exceptions
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    GetIdentifier (session, location, extendedParameters), e.Message, 5));
                }

            // A load that succeeds but yields no map is reported separately, with the mapping
            // name.
            if (schemaMap == null)
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    GetIdentifier (session, location, extendedParameters),
                    string.Format (System.Globalization.CultureInfo.InvariantCulture,
                                   LocalizedStrings.Mapping0IsEmpty, mapping),
                    6));
                }

            // The map must name exactly the requested schema and application. This is an ordinal,
            // case-sensitive string comparison, so "Schema.01.00" and "schema.01.00" do not match.
            if (schemaMap.ECSchemaFullName != schemaFullName)
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    GetIdentifier (session, location, extendedParameters),
                    string.Format (System.Globalization.CultureInfo.InvariantCulture,
                                   LocalizedStrings.Mapping0DoesnTSupportSchema1, mapping, schemaFullName),
                    7));
                }

            if (schemaMap.Application != application)
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    GetIdentifier (session, location, extendedParameters),
                    string.Format (System.Globalization.CultureInfo.InvariantCulture,
                                   LocalizedStrings.Mapping0DoesnTSupportApplication1, mapping, application),
                    8));
                }

            IECSchema schema;
            try
                {
                // Passes the map's schema name, which equals schemaFullName after the check above.
                // Any exception from the lookup is rewrapped with code 9.
                schema = ReadSchema (schemaMap.ECSchemaFullName);
                }
            catch (Exception e)
                {
                throw ThrowingPolicy.Apply (
                    new FailedToOpenException (GetIdentifier (session, location, extendedParameters),
                                               string.Format (System.Globalization.CultureInfo.InvariantCulture,
                                                              LocalizedStrings.AuthenticationFailed0, e.Message),
                                               9));
                }

            // ReadSchema returns null when neither lookup found the schema; that case is reported
            // as code 10 with the requested name.
            if (schema == null)
                {
                throw ThrowingPolicy.Apply (new FailedToOpenException (
                    GetIdentifier (session, location, extendedParameters),
                    string.Format (System.Globalization.CultureInfo.InvariantCulture,
                                   LocalizedStrings.AuthenticationFailedCannotLocateSchema0, schemaFullName),
                    10));
                }

            // Assembles what CreateSQLSession needs. ConnectionStrings is always a one-element
            // array holding the expanded string.
            var parameters = new RepositoryConnectionParameters();
            parameters.ECSchema = schema;
            parameters.ECSchemaMap = schemaMap;

            parameters.Databases = databases;
            parameters.ConnectionStrings = new[] { connectionString };

            return parameters;
            }

        /// <summary>
        /// Open a conneciton for data access
        /// </summary>
        /// <param name="session"></param>
        /// <param name="location"></param>
        /// <param name="connectionInfo"></param>
        /// <param name="extendedParameters"></param>
        /// <returns>a RepositoryConnection object which provides data access</returns>
        public override RepositoryConnection Open (ECSession session, string location,
                                                   ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
            {
            // Initialize throws before any connection object exists, so a validation failure
            // leaves the registry untouched.
            RepositoryConnectionParameters parameters = Initialize (session, location, connectionInfo,
                                                                    extendedParameters);

            // The identifier comes from GetIdentifier for the same location. The user name
            // recorded is the operating-system account running the process.
            var connection = new RepositoryConnection (session, GetIdentifier (session, location, extendedParameters),
                                                       connectionInfo, /*userName*/ Environment.UserName);
            try
                {
                // Failures in building the session or registering it are rewrapped as
                // FailedToOpenException code 11, and no connection is returned.
                SQLSession SQLSession = CreateSQLSession (parameters);

                // Pairs the session with the connection; Close, GetState and GetOpenConnections
                // later reach the session through this pairing.
                ECPluginSessionRegistry.Register (SQLSession, connection);
                }
            catch (Exception e)
                {
                throw ThrowingPolicy.Apply (
                    new FailedToOpenException (GetIdentifier (session, location, extendedParameters),
                                               e.Message,
                                               11));
                }

            return connection;
            }

        public override void Close (RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            if (connection == null)
                {
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));
                }

            // A connection that was never registered, or was already closed, yields no session,
            // and Close then returns without doing anything further.
            SQLSession SQLSession = ECPluginSessionRegistry.GetSession (connection);

            if (SQLSession != null)
                {
                // The session is disposed before it is removed from the registry.
                SQLSession.Dispose ();
                ECPluginSessionRegistry.Unregister (SQLSession);
                }
            }

        /// <summary>
        /// First asks the existing schema locaters for an identical match. On a miss it adds a
        /// file-based locater and asks again, and it returns null if that lookup also misses. Every
        /// call whose first lookup misses adds one more locater.
        /// </summary>
        private static IECSchema ReadSchema (string schemaFullName)
            {
            IECSchema schema = ECObjects.ECObjects.LocateSchema (schemaFullName, ECObjects.SchemaMatchType.Identical, null, null);

            if (schema == null)
                {
                ECObjects.ECObjects.AddSchemaLocater (new SchemaFileLocater ());

                schema = ECObjects.ECObjects.LocateSchema (schemaFullName, ECObjects.SchemaMatchType.Identical, null, null);
                }

            return schema;
            }

        /// <summary>
        /// Creates a uniquely identifying location for supporting repositories
        /// </summary>
        /// <param name="session">The calling session.</param>
        /// <param name="location">The unique location indicating the repository to open or create.</param>
        /// <param name="extendedParameters">Possibly extended parameters.</param>
        /// <returns>
        /// A <see cref="T:RepositoryIdentifier"/> that represents the supporting repository.
        /// </returns>
        public override RepositoryIdentifier GetIdentifier (ECSession session, string location,
                                                            IExtendedParameters extendedParameters)
            {
            // Builds the identifier only from ECPluginID and location, ignoring session and
            // extendedParameters, so the same location always gives an equal identifier.
            return new RepositoryIdentifier (ECPluginID, location, ECPluginID, ECPluginID, null);
            }

        /// <summary>
        /// Creates an identifier for an ECPlugin.
        /// </summary>
        /// <param name="session">The calling session.</param>
        /// <returns>
        /// A new instance of <see cref="T:ECPluginIdentifier"/>.
        /// </returns>
        public override ECPluginIdentifier GetECPluginIdentifier (ECSession session)
            {
            // Combines the plugin ID with the possibly overridden display name.
            return new ECPluginIdentifier (ECPluginID, GetECPluginDisplayName (session));
            }

        /// <summary>
        /// Returns state of repositoryConnection that was passed in as parameter.
        /// </summary>
        /// <param name="connection">target repository</param>
        /// <param name="extendedParameters"></param>
        /// <returns>state of repository connection</returns>
        public override ConnectionState GetState (RepositoryConnection connection,
                                                  IExtendedParameters extendedParameters)
            {
            if (connection == null)
                {
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));
                }

            // A registered connection reports both the Open and AuthenticationAccepted flags. One
            // the registry records as closed reports Closed. Anything else, such as a connection
            // this provider never opened, reports None.
            if (ECPluginSessionRegistry.IsRegistered (connection))
                {
                return ConnectionState.Open | ConnectionState.AuthenticationAccepted;
                }

            if (ECPluginSessionRegistry.IsClosed (connection))
                {
                return ConnectionState.Closed;
                }

            return ConnectionState.None;
            }

        public override ICollection<RepositoryIdentifier> GetKnownRepositories (ECSession session,
                                                                                IExtendedParameters extendedParameters)
            {
            // Returns null rather than an empty collection, so callers must handle null.
            return null;
            }

        public override ICollection<RepositoryConnection> GetOpenConnections (ECSession session,
                                                                              RepositoryIdentifier repository,
                                                                              IExtendedParameters extendedParameters)
            {
            var connections = new List<RepositoryConnection>();

            // Scans every registered session and keeps the connections that belong to the calling
            // ECSession and whose location equals the requested one by exact, case-sensitive
            // string comparison.
            foreach (SQLSession sqlPluginSession in ECPluginSessionRegistry)
                {
                if (sqlPluginSession.Connection.Session.ID == session.ID &&
                    repository.Location == sqlPluginSession.Connection.RepositoryIdentifier.Location)
                    {
                    connections.Add (sqlPluginSession.Connection);
                    }
                }

            return connections;
            }

        public override ICollection<RepositoryConnection> GetOpenConnections (ECSession session,
                                                                              IExtendedParameters extendedParameters)
            {
            var connections = new List<RepositoryConnection>();

            // Same scan as the overload above, without the location filter: every connection owned
            // by the calling ECSession is returned.
            foreach (SQLSession sqlPluginSession in ECPluginSessionRegistry)
                {
                if (sqlPluginSession.Connection.Session.ID == session.ID)
                    {
                    connections.Add (sqlPluginSession.Connection);
                    }
                }

            return connections;
            }

        public override void GetProviderPolicy (RepositoryConnectionServicePolicy policy, ICollection<string> policyAssertions,
                                                IExtendedParameters extendedParameters)
            {
            // Openable is set only when the caller asked for it; other requested assertions are
            // left unset.
            if (policyAssertions.Contains (RepositoryConnectionServicePolicy.PolicyAssertionNames.Openable))
                {
                policy.Openable = new PolicyAssertion (true);
                }
            }

        public override void GetRepositoryPolicy (RepositoryConnectionServicePolicy policy, RepositoryIdentifier repositoryIdentifier,
                                                  ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            // Identifiers belonging to another plugin leave the policy unchanged.
            if (repositoryIdentifier.ECPluginID != ECPluginID)
                {
                return;
                }
            GetProviderPolicy (policy, policyAssertions, extendedParameters);
            }

        public override void GetRepositoryConnectionPolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection,
                                                            ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            // Delegates to the base class repository policy using the connection's identifier. The
            // class and instance overloads below do the same, so their class, key and instance
            // arguments do not affect the result.
            base.GetRepositoryPolicy (policy, repositoryConnection.RepositoryIdentifier, policyAssertions,
                                      extendedParameters);
            }

        public override void GetClassPolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection,  IECClass ecClass, ICollection<string> policyAssertions,
                                             IExtendedParameters extendedParameters)
            {
            base.GetRepositoryPolicy (policy, repositoryConnection.RepositoryIdentifier, policyAssertions,
                                      extendedParameters);
            }

        public override void GetInstancePolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, ECTypedKey typedKey,
                                                ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            base.GetRepositoryPolicy (policy, repositoryConnection.RepositoryIdentifier, policyAssertions,
                                      extendedParameters);
            }

        public override void GetInstancePolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection,
                                                IECInstance instance,
                                                ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            base.GetRepositoryPolicy (policy, repositoryConnection.RepositoryIdentifier, policyAssertions,
                                      extendedParameters);
            }
        }
    }
