// Stand-in for the maker's EC system services (Bentley.ECSystem.Session, Bentley.ECSystem.Repository),
// beside EC/System/ECSystem.cs: the session manager, the connection service that 009 reaches through
// RepositoryConnectionServiceFactory (it opens, creates and closes repositories through the
// connection provider of their plug-in, EC/Plugin/Plugin.cs), and the members of the shared types
// that 009 calls.
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.Plugin;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem
    {
    public partial class PolicyAssertion
        {
        public bool Supported { get { return Value; } }
        }
    }

namespace Bentley.ECSystem.Session
    {
    public static class SessionManager
        {
        private static readonly Dictionary<ECSession, List<Repository.RepositoryConnection>> s_connections = new Dictionary<ECSession, List<Repository.RepositoryConnection>> ();

        public static ECSession CreateSession () { return new ECSession (); }

        internal static List<Repository.RepositoryConnection> ConnectionsOf (ECSession session)
            {
            lock (s_connections)
                {
                List<Repository.RepositoryConnection> list;
                if (!s_connections.TryGetValue (session, out list))
                    s_connections[session] = list = new List<Repository.RepositoryConnection> ();
                return list;
                }
            }

        /// <summary>Closes the session's open connections and the session.</summary>
        public static void CloseSession (ECSession session)
            {
            if (null == session)
                return;
            foreach (Repository.RepositoryConnection connection in ConnectionsOf (session).ToArray ())
                Repository.RepositoryConnectionServiceFactory.GetService ().Close (connection, null);
            lock (s_connections)
                s_connections.Remove (session);
            session.Close ();
            }
        }
    }

namespace Bentley.ECSystem.Repository
    {
    public enum RepositoryConnectionState { Closed, Opened }

    public partial class ConnectionInfo
        {
        public ConnectionInfo () : this (0) { }
        }

    public partial class ConnectionFormatFieldInfo
        {
        public ConnectionFormatFieldInfo () { }

        public ConnectionFormatFieldInfo (string id, string displayName, bool masked)
            {
            ID = id;
            DisplayName = displayName;
            Masked = masked;
            }

        public bool Masked { get; set; }
        }

    public partial class ConnectionFormatInfo
        {
        public ConnectionFormatInfo () { }
        public ConnectionFormatInfo (params ConnectionFormatFieldInfo[] fields) { Fields = fields; }
        public ConnectionFormatFieldInfo GetField (string id) { return null == Fields ? null : Fields.FirstOrDefault (f => f.ID == id); }
        }

    public partial class RepositoryConnectionServicePolicy
        {
        public PolicyAssertion Creatable { get; set; }
        }

    /// <summary>A plug-in that can create a repository (the target of an exchange, created on exchange).</summary>
    public interface IRepositoryCreator
        {
        ICollection<IECClass> CreationProperties { get; }
        void Create (string location, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties);
        }

    public class RepositoryCreationInfo
        {
        public RepositoryCreationInfo () { Properties = new Dictionary<string, string> (); }
        public bool CreateOnExchange { get; set; }
        public Dictionary<string, string> Properties { get; set; }
        }

    /// <summary>Opens, creates and closes repositories through the plug-ins' connection providers.</summary>
    public partial class RepositoryConnectionService
        {
        private static RepositoryConnectionProvider Provider (string ecPluginID)
            {
            MemoryECPlugin.EnsureRegistered ();
            return ECPluginRegistry.GetConnectionProvider (ecPluginID);
            }

        public RepositoryConnection Open (ECSession session, RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IExtendedParameters parameters)
            {
            if (null == identifier)
                throw new ArgumentNullException ("identifier");
            RepositoryConnection connection = Provider (identifier.ECPluginID).Open (session, identifier.Location, connectionInfo ?? new ConnectionInfo (), parameters);
            if (null != session)
                SessionManager.ConnectionsOf (session).Add (connection);
            return connection;
            }

        /// <summary>Creates the repository (its plug-in must be able to) and opens it.</summary>
        public RepositoryConnection Create (ECSession session, RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties)
            {
            IRepositoryCreator creator = Provider (identifier.ECPluginID) as IRepositoryCreator;
            if (null == creator)
                throw new NotSupportedException ("EC plug-in '" + identifier.ECPluginID + "' cannot create repositories.");
            creator.Create (identifier.Location, connectionInfo, creationProperties);
            return Open (session, identifier, connectionInfo, null);
            }

        public void Close (RepositoryConnection connection, IExtendedParameters parameters)
            {
            if (null == connection)
                return;
            if (null != connection.Session)
                SessionManager.ConnectionsOf (connection.Session).Remove (connection);
            Provider (connection.RepositoryIdentifier.ECPluginID).Close (connection, parameters);
            }

        public RepositoryConnectionState GetState (RepositoryConnection connection, IExtendedParameters parameters)
            {
            if (null == connection)
                return RepositoryConnectionState.Closed;
            return (Provider (connection.RepositoryIdentifier.ECPluginID).GetState (connection, parameters) & ConnectionState.Open) != 0
                ? RepositoryConnectionState.Opened : RepositoryConnectionState.Closed;
            }

        public bool IsProviderRegistered (string ecPluginID)
            {
            MemoryECPlugin.EnsureRegistered ();
            return null != ecPluginID && ECPluginRegistry.RegisteredIDs.Contains (ecPluginID);
            }

        public ECPluginIdentifier GetECPluginIdentifier (ECSession session, string ecPluginID)
            {
            return IsProviderRegistered (ecPluginID) ? Provider (ecPluginID).GetECPluginIdentifier (session) : new ECPluginIdentifier (ecPluginID, ecPluginID);
            }

        public ConnectionFormatInfo GetConnectionFormat (ECSession session, string ecPluginID, bool includeValues, IExtendedParameters parameters)
            {
            return IsProviderRegistered (ecPluginID) ? Provider (ecPluginID).GetConnectionFormat (session, includeValues, parameters) : null;
            }

        public ICollection<IECClass> GetCreationProperties (ECSession session, string ecPluginID, IExtendedParameters parameters)
            {
            IRepositoryCreator creator = IsProviderRegistered (ecPluginID) ? Provider (ecPluginID) as IRepositoryCreator : null;
            return null == creator ? new List<IECClass> () : creator.CreationProperties;
            }

        public RepositoryConnectionServicePolicy GetProviderPolicy (string ecPluginID, IExtendedParameters parameters, params string[] assertionNames)
            {
            bool creatable = IsProviderRegistered (ecPluginID) && Provider (ecPluginID) is IRepositoryCreator;
            return new RepositoryConnectionServicePolicy { Creatable = new PolicyAssertion (creatable), Openable = new PolicyAssertion (IsProviderRegistered (ecPluginID)) };
            }
        }

    public static partial class RepositoryConnectionServiceFactory
        {
        private static readonly RepositoryConnectionService s_service = new RepositoryConnectionService (new RepositoryConnectionProvider[0]);
        public static RepositoryConnectionService GetService () { return s_service; }
        }
    }
