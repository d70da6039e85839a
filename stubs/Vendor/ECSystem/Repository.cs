// Stand-in for the maker's EC system services (Bentley.ECSystem.Session, Bentley.ECSystem.Repository):
// sessions, the registry of EC plug-ins, and connections to the repositories a plug-in serves. A
// repository here is an in-memory store of schemas and instances (ECRepository) that a plug-in
// opens by location; MemoryECPlugin serves such stores, and seeds a sample one on request.
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem.Session
    {
    public class ECSession
        {
        internal readonly List<Repository.RepositoryConnection> Connections = new List<Repository.RepositoryConnection> ();
        public bool IsClosed { get; internal set; }
        }

    public static class SessionManager
        {
        public static ECSession CreateSession () { return new ECSession (); }

        public static void CloseSession (ECSession session)
            {
            if (null == session)
                return;
            foreach (Repository.RepositoryConnection connection in session.Connections.ToArray ())
                Repository.RepositoryConnectionServiceFactory.GetService ().Close (connection, null);
            session.IsClosed = true;
            }
        }
    }

namespace Bentley.ECSystem.Repository
    {
    public enum RepositoryConnectionState { Closed, Opened }

    /// <summary>Names a repository: the plug-in that serves it and its location.</summary>
    public class RepositoryIdentifier
        {
        public RepositoryIdentifier () { }

        public RepositoryIdentifier (string ecPluginID, string location, string label, string dataSource, string userName)
            {
            ECPluginID = ecPluginID;
            Location = location;
            Label = label;
            DataSource = dataSource;
            UserName = userName;
            }

        public string ECPluginID { get; set; }
        public string Location { get; set; }
        public string Label { get; set; }
        public string DataSource { get; set; }
        public string UserName { get; set; }

        public override string ToString () { return ECPluginID + ":" + Location; }
        }

    public class ConnectionFieldInfo
        {
        public ConnectionFieldInfo () { }
        public ConnectionFieldInfo (string id, string value) { ID = id; Value = value; }
        public string ID { get; set; }
        public string Value { get; set; }
        public string DisplayName { get; set; }
        }

    /// <summary>The values a plug-in needs to connect (location, user, password ...).</summary>
    public class ConnectionInfo
        {
        public ConnectionInfo () { Fields = new ConnectionFieldInfo[0]; }
        public ConnectionInfo (int fieldCount) { Fields = new ConnectionFieldInfo[fieldCount]; }
        public ConnectionFieldInfo[] Fields { get; set; }

        public string GetValue (string id)
            {
            ConnectionFieldInfo field = null == Fields ? null : Fields.FirstOrDefault (f => null != f && f.ID == id);
            return null == field ? null : field.Value;
            }
        }

    public class ConnectionFormatFieldInfo
        {
        public ConnectionFormatFieldInfo (string id, string displayName, bool masked)
            {
            ID = id;
            DisplayName = displayName;
            Masked = masked;
            }
        public string ID { get; private set; }
        public string DisplayName { get; private set; }
        public bool Masked { get; private set; }
        }

    /// <summary>The fields of a plug-in's connection.</summary>
    public class ConnectionFormatInfo
        {
        public ConnectionFormatInfo (params ConnectionFormatFieldInfo[] fields) { Fields = fields; }
        public ConnectionFormatFieldInfo[] Fields { get; private set; }
        public ConnectionFormatFieldInfo GetField (string id) { return Fields.FirstOrDefault (f => f.ID == id); }
        }

    public class ECPluginIdentifier
        {
        public ECPluginIdentifier (string id, string displayLabel) { ID = id; DisplayLabel = displayLabel; }
        public string ID { get; private set; }
        public string DisplayLabel { get; private set; }
        }

    /// <summary>A repository's contents: its schemas, instances and relationships, by key.</summary>
    public class ECRepository
        {
        public ECRepository (string location) { Location = location; }
        public string Location { get; private set; }
        public readonly List<IECSchema> Schemas = new List<IECSchema> ();
        public readonly Dictionary<ECKey, IECInstance> Instances = new Dictionary<ECKey, IECInstance> ();
        public bool SupportsFiles { get; set; }

        public IEnumerable<IECInstance> GetInstances (IECClass ecClass, bool polymorphic)
            {
            return Instances.Values.Where (i => i.ClassDefinition.Name == ecClass.Name &&
                                                (i.ClassDefinition.Schema == null || ecClass.Schema == null || i.ClassDefinition.Schema.Name == ecClass.Schema.Name)).ToList ();
            }

        public IECSchema FindSchema (string name) { return Schemas.FirstOrDefault (s => s.Name == name); }

        public void Put (IECInstance instance) { Instances[new ECKey (instance)] = instance; }
        }

    /// <summary>An EC plug-in: opens and creates the repositories of one kind.</summary>
    public abstract class ECPlugin
        {
        public abstract string ID { get; }
        public abstract string Label { get; }
        public virtual bool IsAvailable { get { return true; } }
        public virtual bool CanCreate { get { return false; } }
        public virtual bool CanBeSource { get { return true; } }
        public virtual bool CanBeTarget { get { return true; } }
        public abstract ConnectionFormatInfo ConnectionFormat { get; }
        public virtual ICollection<IECClass> CreationProperties { get { return new List<IECClass> (); } }
        public abstract ECRepository Open (RepositoryIdentifier identifier, ConnectionInfo connectionInfo);
        public virtual void Close (ECRepository repository) { }
        public virtual ECRepository Create (RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties)
            {
            throw new NotSupportedException (Label);
            }
        }

    /// <summary>The plug-ins this process knows, by id.</summary>
    public static class ECPluginRegistry
        {
        private static readonly List<ECPlugin> s_plugins = new List<ECPlugin> { new MemoryECPlugin () };

        public static IList<ECPlugin> Plugins { get { return s_plugins; } }

        public static void Register (ECPlugin plugin)
            {
            s_plugins.RemoveAll (p => p.ID == plugin.ID);
            s_plugins.Add (plugin);
            }

        public static ECPlugin Find (string id) { return s_plugins.FirstOrDefault (p => p.ID == id); }
        }

    /// <summary>An open connection to one repository.</summary>
    public class RepositoryConnection
        {
        internal RepositoryConnection (ECSession session, RepositoryIdentifier identifier, ConnectionInfo connectionInfo, ECPlugin plugin, ECRepository repository)
            {
            Session = session;
            RepositoryIdentifier = identifier;
            ConnectionInfo = connectionInfo;
            Plugin = plugin;
            Repository = repository;
            }

        public ECSession Session { get; private set; }
        public RepositoryIdentifier RepositoryIdentifier { get; private set; }
        public ConnectionInfo ConnectionInfo { get; private set; }
        public ECPlugin Plugin { get; private set; }
        public ECRepository Repository { get; private set; }
        public bool IsOpen { get; internal set; }
        }

    public class RepositoryCreationInfo
        {
        public RepositoryCreationInfo () { Properties = new Dictionary<string, string> (); }
        public bool CreateOnExchange { get; set; }
        public Dictionary<string, string> Properties { get; set; }
        }

    public class RepositoryConnectionService
        {
        public RepositoryConnection Open (ECSession session, RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IExtendedParameters parameters)
            {
            if (null == identifier)
                throw new ArgumentNullException ("identifier");
            ECPlugin plugin = ECPluginRegistry.Find (identifier.ECPluginID);
            if (null == plugin)
                throw new InvalidOperationException ("EC plug-in '" + identifier.ECPluginID + "' is not registered.");
            RepositoryConnection connection = new RepositoryConnection (session, identifier, connectionInfo, plugin, plugin.Open (identifier, connectionInfo));
            connection.IsOpen = true;
            if (null != session)
                session.Connections.Add (connection);
            return connection;
            }

        public RepositoryConnection Create (ECSession session, RepositoryIdentifier identifier, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties)
            {
            ECPlugin plugin = ECPluginRegistry.Find (identifier.ECPluginID);
            if (null == plugin)
                throw new InvalidOperationException ("EC plug-in '" + identifier.ECPluginID + "' is not registered.");
            plugin.Create (identifier, connectionInfo, creationProperties);
            return Open (session, identifier, connectionInfo, null);
            }

        public void Close (RepositoryConnection connection, IExtendedParameters parameters)
            {
            if (null == connection || !connection.IsOpen)
                return;
            connection.IsOpen = false;
            connection.Plugin.Close (connection.Repository);
            if (null != connection.Session)
                connection.Session.Connections.Remove (connection);
            }

        public RepositoryConnectionState GetState (RepositoryConnection connection, IExtendedParameters parameters)
            {
            return null != connection && connection.IsOpen ? RepositoryConnectionState.Opened : RepositoryConnectionState.Closed;
            }

        public bool IsProviderRegistered (string ecPluginID) { return null != ECPluginRegistry.Find (ecPluginID); }

        public ECPluginIdentifier GetECPluginIdentifier (ECSession session, string ecPluginID)
            {
            ECPlugin plugin = ECPluginRegistry.Find (ecPluginID);
            return new ECPluginIdentifier (ecPluginID, null == plugin ? ecPluginID : plugin.Label);
            }

        public ConnectionFormatInfo GetConnectionFormat (ECSession session, string ecPluginID, bool includeAll, IExtendedParameters parameters)
            {
            ECPlugin plugin = ECPluginRegistry.Find (ecPluginID);
            return null == plugin ? null : plugin.ConnectionFormat;
            }

        public ICollection<IECClass> GetCreationProperties (ECSession session, string ecPluginID, IExtendedParameters parameters)
            {
            ECPlugin plugin = ECPluginRegistry.Find (ecPluginID);
            return null == plugin ? new List<IECClass> () : plugin.CreationProperties;
            }

        public RepositoryConnectionServicePolicy GetProviderPolicy (string ecPluginID, IExtendedParameters parameters, params string[] assertionNames)
            {
            ECPlugin plugin = ECPluginRegistry.Find (ecPluginID);
            return new RepositoryConnectionServicePolicy { Creatable = new Bentley.EC.Persistence.PolicyAssertion (null != plugin && plugin.CanCreate) };
            }
        }

    public class RepositoryConnectionServicePolicy
        {
        public static class PolicyAssertionNames
            {
            public const string Creatable = "Creatable";
            }

        public Bentley.EC.Persistence.PolicyAssertion Creatable { get; set; }
        }

    public static class RepositoryConnectionServiceFactory
        {
        private static readonly RepositoryConnectionService s_service = new RepositoryConnectionService ();
        public static RepositoryConnectionService GetService () { return s_service; }
        }
    }
