// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence and .Operations): query
// results, change sets, instance change events, policies, batch execution with per-record results, and
// the persistence service that hands each call on a connection to the providers of its plug-in.
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.Collections;
using Bentley.EC.Plugin;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence
{
    [Flags]
    public enum WriteModifiers { None = 0, Files = 1, RetainQueryFolders = 2 }

    [Flags]
    public enum LoadModifiers { None = 0 }

    public class QueryResults : PageableContainer<IECInstance>
    {
        public QueryResults(RepositoryConnection connection, int count, int pageSize, IPageableContainerDataSupplier<IECInstance> supplier, ECQuery query)
            : base(connection, count, pageSize, supplier)
        {
            Connection = connection;
            Query = query;
        }

        public RepositoryConnection Connection { get; private set; }
        public ECQuery Query { get; private set; }
    }

    /// <summary>The state of an element of a change set; the plain names stand for the same values.</summary>
    public enum ChangeSetElementState
    {
        Persisted = 0,
        New = 1,
        Create = New,
        Added = New,
        ModifiedPersisted = 2,
        Modified = ModifiedPersisted,
        Changed = ModifiedPersisted,
        DeletedPersisted = 3,
        Deleted = DeletedPersisted,
        ToBeInserted = 4,
        ToBeUpdated = 5,
        ToBeDeleted = 6
    }

    public enum ChangeClassification { Unspecified }

    /// <summary>Instances to create, modify or delete in one commit, in the order added.</summary>
    public partial class ChangeSet : IEnumerable<IECInstance>, IDisposable
    {
        private readonly List<IECInstance> m_instances = new List<IECInstance>();
        private readonly Dictionary<IECInstance, ChangeSetElementState> m_states = new Dictionary<IECInstance, ChangeSetElementState>();

        public void Add(IECInstance instance, ChangeSetElementState state)
        {
            if (!m_states.ContainsKey(instance))
                m_instances.Add(instance);
            m_states[instance] = state;
        }

        public ChangeSetElementState GetState(IECInstance instance)
        {
            ChangeSetElementState state;
            return m_states.TryGetValue(instance, out state) ? state : ChangeSetElementState.Persisted;
        }

        public int Count { get { return m_instances.Count; } }

        public void Dispose()
        {
        }

        public IEnumerator<IECInstance> GetEnumerator()
        {
            return m_instances.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }

    public class InstanceChangePreviewEventArguments : EventArgs
    {
        public InstanceChangePreviewEventArguments(IECInstance instance, ChangeSetElementState state)
        {
            Instance = instance;
            State = state;
        }

        public IECInstance Instance { get; private set; }
        public ChangeSetElementState State { get; private set; }
        /// <summary>Set by a listener to keep the change out of the change events.</summary>
        public bool ExcludeFromChangeManagementConsideration { get; set; }
    }

    public class InstanceChangeEventArguments : EventArgs
    {
        public InstanceChangeEventArguments(IECInstance oldInstance, IECInstance newInstance, ChangeSetElementState state, IList<PropertyValueDifference> differences)
        {
            OldInstance = oldInstance;
            NewInstance = newInstance;
            State = state;
            Differences = differences;
        }

        public IECInstance OldInstance { get; private set; }
        public IECInstance NewInstance { get; private set; }
        public ChangeSetElementState State { get; private set; }
        public IList<PropertyValueDifference> Differences { get; private set; }
    }

    /// <summary>
    /// Raises the instance change events to the listeners of the framework. Changed events are held
    /// while triggering is suppressed and raised by TriggerInstanceChangedEvent.
    /// </summary>
    public class ChangeEventManager
    {
        public static event EventHandler<InstanceChangePreviewEventArguments> InstanceChangePreview;
        public static event EventHandler<InstanceChangeEventArguments> InstanceChanging;
        public static event EventHandler<InstanceChangeEventArguments> InstanceChanged;

        private readonly List<InstanceChangeEventArguments> m_pending = new List<InstanceChangeEventArguments>();

        internal static bool HasPreviewListener { get { return InstanceChangePreview != null; } }
        internal static bool HasChangingListener { get { return InstanceChanging != null; } }
        internal static bool HasChangedListener { get { return InstanceChanged != null; } }

        public bool SuppressEventTrigger { get; set; }

        public InstanceChangePreviewEventArguments OnInstanceChangePreview(IECInstance instance, ChangeSetElementState state)
        {
            InstanceChangePreviewEventArguments args = new InstanceChangePreviewEventArguments(instance, state);
            EventHandler<InstanceChangePreviewEventArguments> handler = InstanceChangePreview;
            if (handler != null)
                handler(this, args);
            return args;
        }

        public InstanceChangePreviewEventArguments OnRelationshipChangePreview(IECRelationshipInstance instance, ChangeSetElementState state)
        {
            return OnInstanceChangePreview(instance, state);
        }

        public void OnInstanceChanging(IECInstance oldInstance, IECInstance newInstance, ChangeSetElementState state)
        {
            EventHandler<InstanceChangeEventArguments> handler = InstanceChanging;
            if (handler != null)
                handler(this, new InstanceChangeEventArguments(oldInstance, newInstance, state, null));
        }

        public void OnRelationshipChanging(IECRelationshipInstance oldInstance, IECRelationshipInstance newInstance, ChangeSetElementState state)
        {
            OnInstanceChanging(oldInstance, newInstance, state);
        }

        public void OnInstanceChanged(IECInstance instance, IList<PropertyValueDifference> differences, ChangeSetElementState state)
        {
            Changed(new InstanceChangeEventArguments(null, instance, state, differences));
        }

        public void OnRelationshipChanged(IECRelationshipInstance instance, ChangeSetElementState state)
        {
            Changed(new InstanceChangeEventArguments(null, instance, state, null));
        }

        public void OnRelationshipChanged(IECRelationshipInstance oldInstance, IECRelationshipInstance newInstance)
        {
            Changed(new InstanceChangeEventArguments(oldInstance, newInstance, ChangeSetElementState.ToBeUpdated, null));
        }

        private void Changed(InstanceChangeEventArguments args)
        {
            m_pending.Add(args);
            if (!SuppressEventTrigger)
                TriggerInstanceChangedEvent(ChangeClassification.Unspecified);
        }

        public void TriggerInstanceChangedEvent(ChangeClassification classification)
        {
            InstanceChangeEventArguments[] pending = m_pending.ToArray();
            m_pending.Clear();
            EventHandler<InstanceChangeEventArguments> handler = InstanceChanged;
            if (handler != null)
                foreach (InstanceChangeEventArguments args in pending)
                    handler(this, args);
        }
    }

    /// <summary>The change events of one commit on a connection.</summary>
    public class InstanceChangeEventContext : IDisposable
    {
        public InstanceChangeEventContext(RepositoryConnection connection)
        {
            Connection = connection;
            ChangeEventManager = new ChangeEventManager();
        }

        public RepositoryConnection Connection { get; private set; }
        public ChangeEventManager ChangeEventManager { get; private set; }
        public bool HaveAtLeastOneChangePreviewListener { get { return ChangeEventManager.HasPreviewListener; } }
        public bool HaveAtLeastOneChangingListener { get { return ChangeEventManager.HasChangingListener; } }
        public bool HaveAtLeastOneChangedListener { get { return ChangeEventManager.HasChangedListener; } }

        public void Dispose()
        {
        }
    }

    public class InstanceChangeEventsPolicyAssertion : PolicyAssertion
    {
        public InstanceChangeEventsPolicyAssertion(bool value) : base(value) { }

        public bool SupportsInstancesInEvents { get; set; }
        public bool SupportsInstanceChangePreviewEvents { get; set; }
        public bool SupportsInstanceChangingEvents { get; set; }
        public bool GeneratesPropertyValueDifferences { get; set; }
        public bool PerformsRelationshipModificationAsDeleteFollowedByAdd { get; set; }
        public bool SupportsDependencyEvents { get; set; }
        public bool SupportsResourceChangeEvents { get; set; }
        public bool SupportsUndoRedoEvents { get; set; }
    }

    /// <summary>What a plug-in supports for a repository, a class or an instance.</summary>
    public partial class PersistenceServicePolicy
    {
        public static class PolicyAssertionNames
        {
            public const string Selectable = "Selectable";
            public const string SelectablePolymorphically = "SelectablePolymorphically";
            public const string Updateable = "Updateable";
            public const string Insertable = "Insertable";
            public const string Deleteable = "Deleteable";
            public const string SupportsMaxResults = "SupportsMaxResults";
            public const string SupportsInstanceChangeEvents = "SupportsInstanceChangeEvents";
        }

        public PolicyAssertion Selectable { get; set; }
        public PolicyAssertion SelectablePolymorphically { get; set; }
        public PolicyAssertion Updateable { get; set; }
        public PolicyAssertion Insertable { get; set; }
        public PolicyAssertion Deleteable { get; set; }
        public PolicyAssertion SupportsMaxResults { get; set; }
        public InstanceChangeEventsPolicyAssertion SupportsInstanceChangeEvents { get; set; }
    }

    [Serializable]
    public class SchemaNotSupportedException : Exception
    {
        public SchemaNotSupportedException() : base("The class is not supported by the repository's schema mapping.") { }
    }

    /// <summary>The persistence providers of the plug-ins; each call goes to the providers of the connection's plug-in.</summary>
    public partial class PersistenceService
    {
        private readonly List<Bentley.EC.Plugin.PersistenceProvider> m_providers = new List<Bentley.EC.Plugin.PersistenceProvider>();

        public bool IsProviderRegistered(string ecPluginId)
        {
            return m_providers.Exists(p => p.GetECPluginIdentifier(null).ECPluginID == ecPluginId);
        }

        public void AddProvider(Bentley.EC.Plugin.PersistenceProvider provider)
        {
            m_providers.Add(provider);
        }

        private IEnumerable<Bentley.EC.Plugin.PersistenceProvider> ProvidersFor(RepositoryConnection connection, IExtendedParameters extendedParameters)
        {
            ProviderFilter filter = ProviderFilter.From(extendedParameters);
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in m_providers.ToArray())
            {
                string id = provider.GetECPluginIdentifier(connection.Session).ECPluginID;
                if (id == connection.RepositoryIdentifier.ECPluginID && (filter == null || filter.Accepts(id)))
                    yield return provider;
            }
        }

        /// <summary>The instances of the query from the providers of the connection's plug-in, one container.</summary>
        public QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, IExtendedParameters extendedParameters)
        {
            List<IECInstance> instances = new List<IECInstance>();
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, extendedParameters))
                using (QueryResults results = provider.ExecuteQuery(connection, query, pageSize, LoadModifiers.None, extendedParameters))
                    if (results != null)
                        instances.AddRange(results);
            return new QueryResults(connection, instances.Count, pageSize, new ForwardCursorDataSupplier<IECInstance>(instances), query);
        }

        /// <summary>The schema of that full name (Name.MM.mm, or the name alone) known to the connection's providers, or null.</summary>
        public IECSchema GetSchema(RepositoryConnection connection, string schemaFullName)
        {
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, null))
            {
                IECSchema schema = provider.GetSchema(connection, schemaFullName);
                if (schema != null)
                    return schema;
                string[] names = provider.GetLocalSchemaNames(connection) ?? new string[0];
                foreach (string name in names)
                {
                    schema = provider.GetSchema(connection, name);
                    if (schema != null && (schema.FullName == schemaFullName || schema.Name == schemaFullName))
                        return schema;
                }
            }
            return null;
        }

        /// <summary>Hands the change set to the providers of the connection's plug-in; the controller receives each record's result.</summary>
        public void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, IExtendedParameters extendedParameters,
            BatchExecutionController<IECInstance> controller = null)
        {
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, extendedParameters))
                provider.CommitChangeSet(connection, changeSet, comments, WriteModifiers.None, null, null, controller, extendedParameters);
        }

        /// <summary>Executes the operation on the container's instances through the providers of the connection's plug-in.</summary>
        public void ExecuteOperation(RepositoryConnection connection, PageableContainer<IECInstance> container, ECOperation operation, BatchExecutionController<IECInstance> controller)
        {
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, null))
                provider.ExecuteOperations(connection, container, null, new List<ECOperation> { operation }, LoadModifiers.None, WriteModifiers.None, controller, null);
        }

        /// <summary>What the property accessors are read against: the connection's schemas.</summary>
        public object GetSchemaContext(RepositoryConnection connection)
        {
            return GetSchemas(connection);
        }

        /// <summary>The schemas of the connection's providers.</summary>
        public IList<IECSchema> GetSchemas(RepositoryConnection connection)
        {
            List<IECSchema> schemas = new List<IECSchema>();
            foreach (Bentley.EC.Plugin.PersistenceProvider provider in ProvidersFor(connection, null))
                foreach (string name in provider.GetLocalSchemaNames(connection) ?? new string[0])
                {
                    IECSchema schema = provider.GetSchema(connection, name);
                    if (schema != null && !schemas.Contains(schema))
                        schemas.Add(schema);
                }
            return schemas;
        }
    }

    public static class PersistenceServiceFactory
    {
        private static readonly PersistenceService s_service = new PersistenceService();

        public static PersistenceService GetService()
        {
            return s_service;
        }
    }
}

namespace Bentley.EC.Persistence.Operations
{
    public partial class ExecutionError
    {
        public ExecutionError(int errorCode, Exception exception)
        {
            ErrorCode = errorCode;
            Exception = exception;
        }

        public int ErrorCode { get; private set; }
        public Exception Exception { get; private set; }
    }

    /// <summary>The result of one record of a batch: its operations, the instance, and the error if it failed.</summary>
    public partial class ExecutionResult<T>
    {
        public ExecutionResult(IList<ECOperation> operations, T instance, string ecPluginId) : this(operations, instance, null, ecPluginId) { }

        public ExecutionResult(IList<ECOperation> operations, T instance, ExecutionError error, string ecPluginId)
        {
            Operations = operations;
            Instance = instance;
            Error = error;
            ECPluginID = ecPluginId;
        }

        public IList<ECOperation> Operations { get; private set; }
        public T Instance { get; private set; }
        public ExecutionError Error { get; private set; }
        public string ECPluginID { get; private set; }
        public bool Succeeded { get { return Error == null; } }
    }

    [Serializable]
    public class OperationNotSupportedException : Exception
    {
        public OperationNotSupportedException(string message, IList<ECOperation> operations, int index) : base(message)
        {
            Operations = operations;
        }

        public IList<ECOperation> Operations { get; private set; }
    }
}

namespace Bentley.EC.Persistence.Operations
{
    /// <summary>The operations a change set's records are committed with.</summary>
    public static class PersistenceOperation
    {
        public static readonly ECOperation Insert = new InsertOperation();
        public static readonly ECOperation Update = new UpdateOperation();
        public static readonly ECOperation Delete = new DeleteOperation();
    }
}

namespace Bentley.ECSystem.Operations
{
    using Bentley.EC.Persistence.Operations;

    /// <summary>Lets the caller of a batch receive each record's result and cancel the rest.</summary>
    public partial class BatchExecutionController<T>
    {
        private bool m_canceled;

        public event EventHandler<ExecutionResultAvailableEventArgs<T>> ExecutionResultAvailable;

        public void Cancel()
        {
            m_canceled = true;
        }

        public void ThrowIfCanceled()
        {
            if (m_canceled)
                throw new OperationCanceledException();
        }

        public void RaiseExecutionResultAvailable(ExecutionResult<T> result)
        {
            EventHandler<ExecutionResultAvailableEventArgs<T>> handler = ExecutionResultAvailable;
            if (handler != null)
                handler(this, new ExecutionResultAvailableEventArgs<T>(result));
        }
    }

    public class ExecutionResultAvailableEventArgs<T> : EventArgs
    {
        public ExecutionResultAvailableEventArgs(ExecutionResult<T> result)
        {
            Result = result;
        }

        public ExecutionResult<T> Result { get; private set; }
    }
}
