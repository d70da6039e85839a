// Stand-in for the maker's EC persistence framework (Bentley.EC.Persistence and .Operations): query
// results as pageable containers, change sets, instance change events, policies, batch execution with
// per-record results, and the persistence service that hands a connection's calls to its plug-in.
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence
{
    public class LoadModifiers { }

    public class WriteModifiers { }

    /// <summary>Instances read page by page from a data supplier; read once, then kept.</summary>
    public class PageableContainer<T> : IDisposable
    {
        private readonly IPageableContainerDataSupplier<T> m_supplier;
        private List<T> m_elements;

        public PageableContainer(IPageableContainerDataSupplier<T> supplier)
        {
            m_supplier = supplier;
        }

        public IEnumerable<T> ElementsInAllPages
        {
            get
            {
                if (m_elements == null)
                    m_elements = new List<T>(m_supplier.Items);
                return m_elements;
            }
        }

        public void Dispose()
        {
            m_supplier.Dispose();
        }
    }

    /// <summary>The instances a query gave on a connection.</summary>
    public class QueryResults : PageableContainer<IECInstance>
    {
        public QueryResults(RepositoryConnection connection, int totalCount, int pageSize, IPageableContainerDataSupplier<IECInstance> supplier, ECQuery query)
            : base(supplier)
        {
            Connection = connection;
            TotalCount = totalCount;
            Query = query;
        }

        public RepositoryConnection Connection { get; private set; }
        public int TotalCount { get; private set; }
        public ECQuery Query { get; private set; }
    }

    public enum ChangeSetElementState { Added, Changed, Deleted, ToBeInserted, ToBeUpdated, ToBeDeleted }

    public enum ChangeClassification { Unspecified }

    /// <summary>Instances to commit, each with what is to happen to it.</summary>
    public class ChangeSet : IEnumerable<IECInstance>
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
            return m_states[instance];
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
    public class PersistenceServicePolicy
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

    /// <summary>Hands the persistence calls on a connection to the persistence provider of its plug-in.</summary>
    public class PersistenceService
    {
        private static PersistenceProvider ProviderOf(RepositoryConnection connection)
        {
            return ECPluginRegistry.GetPersistenceProvider(connection.RepositoryIdentifier.ECPluginID);
        }

        /// <summary>The context the connection's schemas are read in: its provider, or null for an unknown plug-in.</summary>
        public object GetSchemaContext(RepositoryConnection connection)
        {
            return ProviderOf(connection);
        }

        public IECSchema GetSchema(RepositoryConnection connection, string schemaFullName)
        {
            return ProviderOf(connection).GetSchema(connection, schemaFullName);
        }

        public QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query)
        {
            return ProviderOf(connection).ExecuteQuery(connection, query, -1, new LoadModifiers(), null);
        }

        public void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, BatchExecutionController<IECInstance> controller)
        {
            ProviderOf(connection).CommitChangeSet(connection, changeSet, null, new WriteModifiers(), null, null, controller, null);
        }

        public void ExecuteOperation(RepositoryConnection connection, PageableContainer<IECInstance> container, ECOperation operation, BatchExecutionController<IECInstance> controller)
        {
            ProviderOf(connection).ExecuteOperations(connection, container, null, new List<ECOperation> { operation }, new LoadModifiers(), new WriteModifiers(), controller, null);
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
    public class ExecutionError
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
    public class ExecutionResult<T>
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

    /// <summary>Lets the caller of a batch receive each record's result and cancel the rest.</summary>
    public class BatchExecutionController<T>
    {
        private bool m_canceled;

        public event EventHandler<ExecutionResultEventArgs<T>> ExecutionResultAvailable;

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
            EventHandler<ExecutionResultEventArgs<T>> handler = ExecutionResultAvailable;
            if (handler != null)
                handler(this, new ExecutionResultEventArgs<T>(result));
        }
    }

    public class ExecutionResultEventArgs<T> : EventArgs
    {
        public ExecutionResultEventArgs(ExecutionResult<T> result)
        {
            Result = result;
        }

        public ExecutionResult<T> Result { get; private set; }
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
