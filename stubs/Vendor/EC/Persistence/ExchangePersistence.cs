// Stand-in for the maker's EC persistence services (Bentley.EC.Persistence, .Query), beside
// Persistence.cs and Query.cs: the members 009 calls on the shared types (the persistence service's
// policies, queries and writes on a connection, handed to its plug-in's persistence provider; the
// default policies; pageable containers over lists; change-set enumeration; the query's classes and
// XML), the schema context of a connection, and the query helper.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence.Query
    {
    public partial class ECQuery
        {
        public IEnumerable<IECClass> Classes { get { return SearchClasses.Select (s => s.Class); } }

        }

    public static class QueryHelper
        {
        public static ECQuery CreateQuery (IECSchema schema, bool polymorphic, params string[] classNames)
            {
            ECQuery query = new ECQuery ();
            foreach (string name in classNames)
                {
                IECClass ecClass = schema[name];
                if (null == ecClass)
                    throw new ArgumentException ("Class '" + name + "' is not in schema " + schema.Name);
                query.SearchClasses.Add (new SearchClass (ecClass, polymorphic));
                }
            return query;
            }
        }
    }

namespace Bentley.EC.Persistence
    {
    public enum ChangeSetEnumeratorFlags { None = 0 }

    public static class ECPolicy
        {
        /// <summary>The names of the policy's assertions (the constants of its PolicyAssertionNames).</summary>
        public static List<string> GetAllPolicyAssertionNames<T> ()
            {
            Type names = typeof (T).GetNestedType ("PolicyAssertionNames");
            return null == names ? new List<string> () : names.GetFields ().Select (f => (string)f.GetValue (null)).ToList ();
            }
        }

    public partial class ChangeSet
        {
        public IEnumerable<IECInstance> GetEnumerable (ChangeSetEnumeratorFlags flags) { return this; }
        }

    public partial class PersistenceServicePolicy
        {
        public PersistenceServicePolicy ()
            {
            Selectable = SelectablePolymorphically = Updateable = Insertable = Deleteable = SupportsMaxResults = new PolicyAssertion (false);
            FileBackable = FolderBackable = new PolicyAssertion (false);
            SupportsInstanceChangeEvents = new InstanceChangeEventsPolicyAssertion (false);
            }

        public PolicyAssertion FileBackable { get; set; }
        public PolicyAssertion FolderBackable { get; set; }

        /// <summary>The assertion of that name (one of PolicyAssertionNames).</summary>
        public PolicyAssertion this[string assertionName]
            {
            get { return (PolicyAssertion)GetType ().GetProperty (assertionName).GetValue (this, null); }
            }
        }

    /// <summary>The elements of several suppliers, one after the other.</summary>
    public class AggregateForwardCursorDataSupplier<T> : IPageableContainerDataSupplier<T>
        {
        private readonly IEnumerable<IPageableContainerDataSupplier<T>> m_suppliers;
        public AggregateForwardCursorDataSupplier (IEnumerable<IPageableContainerDataSupplier<T>> suppliers) { m_suppliers = suppliers.ToList (); }
        public IEnumerable<T> Items { get { return m_suppliers.SelectMany (s => s.Items); } }
        }

    public static class EnumerableAdapter
        {
        public static IEnumerable<TTo> Create<TTo, TFrom> (IEnumerable<TFrom> source) where TFrom : TTo { return source.Cast<TTo> (); }
        }

    public partial class PersistenceService
        {
        private static PersistenceProvider Provider (string ecPluginID)
            {
            MemoryECPlugin.EnsureRegistered ();
            PersistenceProvider provider = ECPluginRegistry.GetPersistenceProvider (ecPluginID);
            if (null == provider)
                throw new ArgumentException ("No plug-in " + ecPluginID + " is registered.");
            return provider;
            }

        public QueryResults ExecuteQuery (RepositoryConnection connection, ECQuery query, int pageSize)
            {
            return Provider (connection.RepositoryIdentifier.ECPluginID).ExecuteQuery (connection, query, pageSize, new LoadModifiers (), null);
            }

        public PersistenceServicePolicy GetProviderPolicy (string ecPluginID, IExtendedParameters parameters)
            {
            PersistenceServicePolicy policy = new PersistenceServicePolicy ();
            Provider (ecPluginID).GetProviderPolicy (policy, ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy> (), parameters);
            return policy;
            }

        public PersistenceServicePolicy GetRepositoryPolicy (RepositoryIdentifier identifier, IExtendedParameters parameters)
            {
            PersistenceServicePolicy policy = new PersistenceServicePolicy ();
            Provider (identifier.ECPluginID).GetRepositoryPolicy (policy, identifier, ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy> (), parameters);
            return policy;
            }

        public PersistenceServicePolicy GetRepositoryConnectionPolicy (RepositoryConnection connection, IExtendedParameters parameters)
            {
            PersistenceServicePolicy policy = new PersistenceServicePolicy ();
            Provider (connection.RepositoryIdentifier.ECPluginID).GetRepositoryConnectionPolicy (policy, connection, ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy> (), parameters);
            return policy;
            }

        public PersistenceServicePolicy GetClassPolicy (RepositoryConnection connection, IECClass ecClass, IExtendedParameters parameters)
            {
            PersistenceServicePolicy policy = new PersistenceServicePolicy ();
            Provider (connection.RepositoryIdentifier.ECPluginID).GetClassPolicy (policy, connection, ecClass, ECPolicy.GetAllPolicyAssertionNames<PersistenceServicePolicy> (), parameters);
            return policy;
            }

        public void ExecuteOperations (RepositoryConnection connection, PageableContainer<IECInstance> instances, string comments, IList<ECOperation> operations,
                                       int flags, WriteModifiers modifiers, BatchExecutionController<IECInstance> controller, IExtendedParameters parameters)
            {
            Provider (connection.RepositoryIdentifier.ECPluginID).ExecuteOperations (connection, instances, comments, operations, new LoadModifiers (), modifiers, controller, parameters);
            }

        public void CommitChangeSet (RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers modifiers, IList<ECOperation> preCommit,
                                     IList<ECOperation> postCommit, BatchExecutionController<IECInstance> controller, IExtendedParameters parameters)
            {
            Provider (connection.RepositoryIdentifier.ECPluginID).CommitChangeSet (connection, changeSet, comments, modifiers, preCommit, postCommit, controller, parameters);
            }
        }
    }

namespace Bentley.ECSystem
    {
    public partial class PageableContainer<T> : IPageableContainerDataSupplier<T>
        {
        public PageableContainer (object owner, int count, int pageSize, IEnumerable<T> elements)
            : this (owner, count, pageSize, new ForwardCursorDataSupplier<T> (elements.ToList ()))
            {
            }

        IEnumerable<T> IPageableContainerDataSupplier<T>.Items { get { return ElementsInAllPages; } }
        }
    }
