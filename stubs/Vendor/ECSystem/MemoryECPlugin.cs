// Stand-in for an EC plug-in of the maker's framework: repositories held in memory for the life of
// the process, one per location, served through the framework's two provider classes. Every
// repository carries the sample schema "Exchange" (projects, boreholes and the relationship between
// them); a location whose name contains "sample" starts with sample instances, any other starts empty.
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;
using Bentley.EC.Persistence.Operations;
using Bentley.ECSystem.Session;

namespace Bentley.ECSystem.Repository
    {
    /// <summary>A repository's contents: its schemas and its instances and relationships, by key.</summary>
    public class MemoryRepository
        {
        public MemoryRepository (string location) { Location = location; }
        public string Location { get; private set; }
        public readonly List<IECSchema> Schemas = new List<IECSchema> ();
        public readonly Dictionary<ECKey, IECInstance> Instances = new Dictionary<ECKey, IECInstance> ();

        public IECSchema FindSchema (string name) { return Schemas.FirstOrDefault (s => s.Name == name || s.FullName == name); }
        public void Put (IECInstance instance) { Instances[new ECKey (instance)] = instance; }
        }

    public static class MemoryECPlugin
        {
        public const string PluginID = "Bentley.ECMemoryPlugin";
        public const string Label = "In-memory repository";
        public const string LocationField = "Location";
        private static readonly Dictionary<string, MemoryRepository> s_repositories = new Dictionary<string, MemoryRepository> (StringComparer.OrdinalIgnoreCase);
        private static bool s_registered;

        /// <summary>
        /// Registers the plug-ins of the process with the framework (once): this one, and those its
        /// configuration names in appSettings "ECPlugins" (per plug-in its connection and persistence
        /// provider types, joined by '|'; plug-ins separated by ';').
        /// </summary>
        public static void EnsureRegistered ()
            {
            if (s_registered)
                return;
            s_registered = true;
            ECPluginRegistry.Register (typeof (MemoryConnectionProvider).AssemblyQualifiedName, typeof (MemoryPersistenceProvider).AssemblyQualifiedName);
            string configured = System.Configuration.ConfigurationManager.AppSettings["ECPlugins"];
            if (String.IsNullOrEmpty (configured))
                return;
            foreach (string plugin in configured.Split (new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                {
                string[] types = plugin.Split ('|');
                ECPluginRegistry.Register (types[0].Trim (), types[1].Trim ());
                }
            }

        public static MemoryRepository Get (string location, bool create)
            {
            lock (s_repositories)
                {
                MemoryRepository repository;
                if (create || !s_repositories.TryGetValue (location, out repository))
                    s_repositories[location] = repository = CreateRepository (location);
                return repository;
                }
            }

        public static MemoryRepository Of (RepositoryConnection connection) { return Get (connection.RepositoryIdentifier.Location, false); }

        private static MemoryRepository CreateRepository (string location)
            {
            MemoryRepository repository = new MemoryRepository (location);
            ECSchema schema = CreateSampleSchema ();
            repository.Schemas.Add (schema);
            if (location.IndexOf ("sample", StringComparison.OrdinalIgnoreCase) >= 0)
                {
                IECInstance project = schema["Project"].CreateInstance ();
                project.InstanceId = "P1";
                project["Name"].StringValue = "Harbour extension";
                repository.Put (project);
                for (int ii = 1; ii <= 3; ii++)
                    {
                    IECInstance borehole = schema["Borehole"].CreateInstance ();
                    borehole.InstanceId = "BH" + ii;
                    borehole["Name"].StringValue = "BH-" + ii;
                    borehole["Depth"].DoubleValue = 10.0 * ii;
                    repository.Put (borehole);
                    IECRelationshipInstance rel = ((IECRelationshipClass)schema["ProjectHasBoreholes"]).Relate (project, borehole);
                    rel.InstanceId = "P1-BH" + ii;
                    repository.Put (rel);
                    }
                }
            return repository;
            }

        public static ECSchema CreateSampleSchema ()
            {
            ECSchema schema = new ECSchema ("Exchange", 1, 0, "ex");
            ECClass project = new ECClass ("Project");
            project.Add (new ECProperty ("Name", ECObjects.ECObjects.StringType));
            schema.AddClass (project);
            ECClass borehole = new ECClass ("Borehole");
            borehole.Add (new ECProperty ("Name", ECObjects.ECObjects.StringType));
            borehole.Add (new ECProperty ("Depth", ECObjects.ECObjects.DoubleType));
            schema.AddClass (borehole);
            ECRelationshipClass rel = new ECRelationshipClass ("ProjectHasBoreholes") { Strength = StrengthType.Holding };
            ((ECRelationshipConstraint)rel.Source).AddClass (project);
            ((ECRelationshipConstraint)rel.Target).AddClass (borehole);
            schema.AddClass (rel);
            return schema;
            }
        }

    public class MemoryConnectionProvider : RepositoryConnectionProvider, IRepositoryCreator
        {
        private readonly List<RepositoryConnection> m_open = new List<RepositoryConnection> ();

        private static string LocationOf (string location, ConnectionInfo connectionInfo)
            {
            string value = null == connectionInfo ? null : connectionInfo.GetFieldValue (MemoryECPlugin.LocationField);
            return String.IsNullOrEmpty (value) ? location : value;
            }

        public override ConnectionFormatInfo GetConnectionFormat (ECSession session, bool includeValues, IExtendedParameters extendedParameters)
            {
            return new ConnectionFormatInfo (new ConnectionFormatFieldInfo (MemoryECPlugin.LocationField, "Location", false));
            }

        public override RepositoryConnection Open (ECSession session, string location, ConnectionInfo connectionInfo, IExtendedParameters extendedParameters)
            {
            location = LocationOf (location, connectionInfo);
            if (String.IsNullOrEmpty (location))
                throw new ArgumentException ("The repository has no location.");
            MemoryECPlugin.Get (location, false);
            RepositoryConnection connection = new RepositoryConnection (session, GetIdentifier (session, location, extendedParameters), connectionInfo, null);
            lock (m_open)
                m_open.Add (connection);
            return connection;
            }

        public override void Close (RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            lock (m_open)
                m_open.Remove (connection);
            }

        public override RepositoryIdentifier GetIdentifier (ECSession session, string location, IExtendedParameters extendedParameters)
            {
            return new RepositoryIdentifier (MemoryECPlugin.PluginID, location, location, MemoryECPlugin.Label, null);
            }

        public override ECPluginIdentifier GetECPluginIdentifier (ECSession session) { return new ECPluginIdentifier (MemoryECPlugin.PluginID, MemoryECPlugin.Label); }

        public override ConnectionState GetState (RepositoryConnection connection, IExtendedParameters extendedParameters)
            {
            lock (m_open)
                return m_open.Contains (connection) ? ConnectionState.Open : ConnectionState.Closed;
            }

        public override ICollection<RepositoryIdentifier> GetKnownRepositories (ECSession session, IExtendedParameters extendedParameters) { return new List<RepositoryIdentifier> (); }

        public override ICollection<RepositoryConnection> GetOpenConnections (ECSession session, RepositoryIdentifier repository, IExtendedParameters extendedParameters)
            {
            lock (m_open)
                return m_open.Where (c => c.Session == session && c.RepositoryIdentifier.Location == repository.Location).ToList ();
            }

        public override ICollection<RepositoryConnection> GetOpenConnections (ECSession session, IExtendedParameters extendedParameters)
            {
            lock (m_open)
                return m_open.Where (c => c.Session == session).ToList ();
            }

        public override void GetRepositoryConnectionPolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { policy.Openable = new PolicyAssertion (true); }
        public override void GetClassPolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { }
        public override void GetInstancePolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, ECTypedKey typedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { }
        public override void GetInstancePolicy (RepositoryConnectionServicePolicy policy, RepositoryConnection repositoryConnection, IECInstance instance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { }

        public ICollection<IECClass> CreationProperties { get { return new List<IECClass> (); } }

        public void Create (string location, ConnectionInfo connectionInfo, IDictionary<string, string> creationProperties)
            {
            MemoryECPlugin.Get (LocationOf (location, connectionInfo), true);
            }
        }

    public class MemoryPersistenceProvider : PersistenceProvider
        {
        public override string[] GetLocalSchemaNames (RepositoryConnection connection) { return MemoryECPlugin.Of (connection).Schemas.Select (s => s.Name).ToArray (); }

        public override IECSchema GetSchema (RepositoryConnection connection, string schemaFullName) { return MemoryECPlugin.Of (connection).FindSchema (schemaFullName); }

        public override QueryResults ExecuteQuery (RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
            {
            MemoryRepository repository = MemoryECPlugin.Of (connection);
            List<IECInstance> results = new List<IECInstance> ();
            foreach (SearchClass searchClass in query.SearchClasses)
                results.AddRange (repository.Instances.Values.Where (i => i.ClassDefinition.Name == searchClass.Class.Name &&
                    (null == searchClass.Class.Schema || i.ClassDefinition.Schema.Name == searchClass.Class.Schema.Name)));
            if (query.MaxResults > 0 && results.Count > query.MaxResults)
                results.RemoveRange (query.MaxResults, results.Count - query.MaxResults);
            return new QueryResults (connection, results.Count, pageSize, new ForwardCursorDataSupplier<IECInstance> (results), query);
            }

        public override void CommitChangeSet (RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers,
            IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> controller, IExtendedParameters extendedParameters)
            {
            foreach (IECInstance instance in changeSet.ToList ())
                {
                ChangeSetElementState state = changeSet.GetState (instance);
                ECOperation operation = (state == ChangeSetElementState.Deleted || state == ChangeSetElementState.ToBeDeleted) ? (ECOperation)new DeleteOperation () : new InsertOrUpdateOperation ();
                if (!Execute (connection, instance, new List<ECOperation> { operation }, controller))
                    break;
                }
            }

        public override void ExecuteOperations (RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> controller, IExtendedParameters extendedParameters)
            {
            foreach (IECInstance instance in container.ElementsInAllPages.ToList ())
                if (!Execute (connection, instance, operationSequence, controller))
                    break;
            }

        public override void ExecuteOperations (RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> controller, IExtendedParameters extendedParameters)
            {
            ExecuteOperations (connection, ExecuteQuery (connection, query, -1, loadModifiers, extendedParameters), comments, operationSequence, loadModifiers, writeModifiers, controller, extendedParameters);
            }

        /// <summary>Runs the operations on one instance and reports the result; false when the batch is to stop.</summary>
        private static bool Execute (RepositoryConnection connection, IECInstance instance, IList<ECOperation> operations, BatchExecutionController<IECInstance> controller)
            {
            if (null != controller && !controller.Continue ())
                return false;
            MemoryRepository repository = MemoryECPlugin.Of (connection);
            ExecutionResult<IECInstance> result;
            try
                {
                IECInstance written = instance;
                foreach (ECOperation operation in operations)
                    written = Apply (repository, operation, instance);
                result = new ExecutionResult<IECInstance> (operations, written, MemoryECPlugin.PluginID);
                }
            catch (Exception e)
                {
                result = new ExecutionResult<IECInstance> (operations, instance, new ExecutionError (0, e), MemoryECPlugin.PluginID);
                }
            if (null != controller)
                controller.RaiseExecutionResultAvailable (result);
            return true;
            }

        private static IECInstance Apply (MemoryRepository repository, ECOperation operation, IECInstance instance)
            {
            bool exists = repository.Instances.ContainsKey (new ECKey (instance));
            if (operation is DeleteOperation)
                {
                Remove (repository, instance);
                return instance;
                }
            if (operation is InsertOperation && exists)
                throw new InvalidOperationException ("Instance " + instance.InstanceId + " already exists.");
            if (operation is UpdateOperation && !exists)
                throw new InvalidOperationException ("Instance " + instance.InstanceId + " does not exist.");
            if (operation is InsertOperation || operation is UpdateOperation || operation is InsertOrUpdateOperation)
                return Write (repository, instance);
            return instance;
            }

        private static IECInstance Find (MemoryRepository repository, IECInstance instance)
            {
            IECInstance found;
            return null != instance && repository.Instances.TryGetValue (new ECKey (instance), out found) ? found : null;
            }

        /// <summary>Writes a copy of the instance, of the repository's own class, related to the repository's own instances.</summary>
        private static IECInstance Write (MemoryRepository repository, IECInstance instance)
            {
            IECSchema schema = repository.FindSchema (null == instance.ClassDefinition.Schema ? null : instance.ClassDefinition.Schema.Name);
            IECClass ecClass = null == schema ? null : schema[instance.ClassDefinition.Name];
            if (null == ecClass)
                throw new InvalidOperationException ("Class " + instance.ClassDefinition.Name + " is not in the target repository.");
            IECInstance existing = Find (repository, instance);
            IECRelationshipInstance relationship = instance as IECRelationshipInstance;
            IECInstance copy;
            if (null != relationship)
                {
                IECInstance source = Find (repository, relationship.Source), target = Find (repository, relationship.Target);
                if (null == source || null == target)
                    throw new InvalidOperationException ("The related instances of " + instance.InstanceId + " are not in the target repository.");
                if (null != existing)
                    Remove (repository, existing);
                copy = ((IECRelationshipClass)ecClass).Relate (source, target);
                }
            else if (null != existing)
                copy = existing;
            else
                copy = ecClass.CreateInstance ();
            copy.InstanceId = instance.InstanceId;
            foreach (IECPropertyValue value in instance)
                if (null != ecClass[value.AccessString])
                    copy[value.AccessString].NativeValue = value.NativeValue;
            repository.Put (copy);
            return copy;
            }

        private static void Remove (MemoryRepository repository, IECInstance instance)
            {
            IECInstance existing = Find (repository, instance);
            if (null == existing)
                return;
            List<IECRelationshipInstance> related = existing.GetRelationshipInstances ().ToList ();
            IECRelationshipInstance self = existing as IECRelationshipInstance;
            if (null != self)
                related = new List<IECRelationshipInstance> { self };
            foreach (IECRelationshipInstance relationship in related)
                {
                repository.Instances.Remove (new ECKey (relationship));
                if (null != relationship.Source) relationship.Source.GetRelationshipInstances ().Remove (relationship);
                if (null != relationship.Target) relationship.Target.GetRelationshipInstances ().Remove (relationship);
                }
            repository.Instances.Remove (new ECKey (existing));
            }

        public override ECPluginIdentifier GetECPluginIdentifier (ECSession session) { return new ECPluginIdentifier (MemoryECPlugin.PluginID, MemoryECPlugin.Label); }

        private static void All (PersistenceServicePolicy policy, bool value)
            {
            policy.Selectable = policy.SelectablePolymorphically = policy.Insertable = policy.Updateable = policy.Deleteable = new PolicyAssertion (value);
            }

        public override void GetProviderPolicy (PersistenceServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { All (policy, true); }
        public override void GetRepositoryPolicy (PersistenceServicePolicy policy, RepositoryIdentifier repositoryIdentifier, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { All (policy, true); }
        public override void GetRepositoryConnectionPolicy (PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { All (policy, true); }

        public override void GetClassPolicy (PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, IECClass ecClass, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            All (policy, null != ecClass.Schema && null != MemoryECPlugin.Of (repositoryConnection).FindSchema (ecClass.Schema.Name));
            }

        public override void GetInstancePolicy (PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, ECTypedKey typedKey, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { All (policy, true); }
        public override void GetInstancePolicy (PersistenceServicePolicy policy, RepositoryConnection repositoryConnection, IECInstance instance, ICollection<string> policyAssertions, IExtendedParameters extendedParameters) { All (policy, true); }
        }
    }
