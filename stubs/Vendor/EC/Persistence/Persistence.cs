// Stand-in for the maker's EC persistence services (Bentley.EC.Persistence, .Query, .Operations):
// queries over the classes of an open repository (ECRepository of the system stand-in), their
// results as pageable containers, the policies a repository answers with, and the operations
// (insert, update, delete, insert-or-update) and change sets that write instances into it.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Persistence.Query
    {
    public class SearchClass
        {
        public SearchClass (IECClass ecClass, bool isPolymorphic) { Class = ecClass; IsPolymorphic = isPolymorphic; }
        public IECClass Class { get; set; }
        public bool IsPolymorphic { get; set; }
        }

    public class RelatedInstanceSpecifier
        {
        public IECRelationshipClass RelationshipClass { get; set; }
        public IECClass RelatedClass { get; set; }
        public RelatedInstanceDirection RelatedDirection { get; set; }
        public bool IsRelatedPolyMorphic { get; set; }
        }

    public class RelatedInstanceSelectCriteria
        {
        public RelatedInstanceSelectCriteria () { SelectedRelatedInstances = new List<RelatedInstanceSelectCriteria> (); }
        public RelatedInstanceSpecifier RelatedClassSpecifier { get; set; }
        public List<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get; private set; }
        }

    public class SelectCriteria
        {
        public SelectCriteria () { SelectedRelatedInstances = new List<RelatedInstanceSelectCriteria> (); }
        public List<RelatedInstanceSelectCriteria> SelectedRelatedInstances { get; private set; }
        }

    public partial class ECQuery
        {
        private readonly List<SearchClass> m_searchClasses = new List<SearchClass> ();
        private readonly SelectCriteria m_select = new SelectCriteria ();

        public ECQuery () { }

        public ECQuery (params IECClass[] classes)
            {
            foreach (IECClass ecClass in classes)
                m_searchClasses.Add (new SearchClass (ecClass, false));
            }

        public List<SearchClass> SearchClasses { get { return m_searchClasses; } }
        public IEnumerable<IECClass> Classes { get { return m_searchClasses.Select (s => s.Class); } }
        public SelectCriteria SelectClause { get { return m_select; } }

        /// <summary>Writes the query as XML: its search classes (schema, class, polymorphic).</summary>
        public void WriteXml (XmlWriter writer, IExtendedParameters parameters)
            {
            writer.WriteStartElement ("ECQuery");
            foreach (SearchClass searchClass in m_searchClasses)
                {
                writer.WriteStartElement ("SearchClass");
                writer.WriteAttributeString ("schema", null == searchClass.Class.Schema ? "" : searchClass.Class.Schema.Name);
                writer.WriteAttributeString ("class", searchClass.Class.Name);
                writer.WriteAttributeString ("polymorphic", searchClass.IsPolymorphic ? "true" : "false");
                writer.WriteEndElement ();
                }
            writer.WriteEndElement ();
            }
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
    [Flags]
    public enum WriteModifiers { None = 0, Files = 1, RetainQueryFolders = 2 }

    /// <summary>Whether a repository supports one capability.</summary>
    public class PolicyAssertion
        {
        public PolicyAssertion (bool supported) { Supported = supported; }
        public bool Supported { get; set; }
        }

    public class PersistenceServicePolicy
        {
        public static class PolicyAssertionNames
            {
            public const string Selectable = "Selectable";
            public const string SelectablePolymorphically = "SelectablePolymorphically";
            public const string Insertable = "Insertable";
            public const string Updateable = "Updateable";
            public const string Deleteable = "Deleteable";
            public const string FileBackable = "FileBackable";
            public const string FolderBackable = "FolderBackable";
            }

        public PersistenceServicePolicy () : this (false) { }

        public PersistenceServicePolicy (bool supported)
            {
            Selectable = new PolicyAssertion (supported);
            SelectablePolymorphically = new PolicyAssertion (supported);
            Insertable = new PolicyAssertion (supported);
            Updateable = new PolicyAssertion (supported);
            Deleteable = new PolicyAssertion (supported);
            FileBackable = new PolicyAssertion (false);
            FolderBackable = new PolicyAssertion (false);
            }

        public PolicyAssertion Selectable { get; set; }
        public PolicyAssertion SelectablePolymorphically { get; set; }
        public PolicyAssertion Insertable { get; set; }
        public PolicyAssertion Updateable { get; set; }
        public PolicyAssertion Deleteable { get; set; }
        public PolicyAssertion FileBackable { get; set; }
        public PolicyAssertion FolderBackable { get; set; }

        public PolicyAssertion this[string assertionName]
            {
            get { return (PolicyAssertion)GetType ().GetProperty (assertionName).GetValue (this, null); }
            }
        }

    public static class ECPolicy
        {
        public static List<string> GetAllPolicyAssertionNames<T> ()
            {
            Type names = typeof (T).GetNestedType ("PolicyAssertionNames");
            return null == names ? new List<string> () : names.GetFields ().Select (f => (string)f.GetValue (null)).ToList ();
            }
        }

    /// <summary>Supplies the elements of a pageable container.</summary>
    public interface IPageableContainerDataSupplier<T> : IEnumerable<T> { }

    /// <summary>The elements of several suppliers, one after the other.</summary>
    public class AggregateForwardCursorDataSupplier<T> : IPageableContainerDataSupplier<T>
        {
        private readonly IEnumerable<IPageableContainerDataSupplier<T>> m_suppliers;
        public AggregateForwardCursorDataSupplier (IEnumerable<IPageableContainerDataSupplier<T>> suppliers) { m_suppliers = suppliers; }
        public IEnumerator<T> GetEnumerator () { return m_suppliers.SelectMany (s => s).GetEnumerator (); }
        IEnumerator IEnumerable.GetEnumerator () { return GetEnumerator (); }
        }

    public static class EnumerableAdapter
        {
        public static IEnumerable<TTo> Create<TTo, TFrom> (IEnumerable<TFrom> source) where TFrom : TTo { return source.Cast<TTo> (); }
        }

    /// <summary>The results of a query, handed out page by page (here: all held at once).</summary>
    public class PageableContainer<T> : IDisposable, IPageableContainerDataSupplier<T>
        {
        private List<T> m_elements;

        public PageableContainer (IEnumerable<T> elements) { m_elements = new List<T> (elements); }

        public PageableContainer (RepositoryConnection connection, int count, int pageSize, IEnumerable<T> elements)
            : this (elements)
            {
            Connection = connection;
            }

        public RepositoryConnection Connection { get; private set; }
        public int Count { get { return m_elements.Count; } }
        public IEnumerable<T> ElementsInAllPages { get { return m_elements; } }
        public bool IsDisposed { get; private set; }

        public void Dispose () { IsDisposed = true; }
        public IEnumerator<T> GetEnumerator () { return m_elements.GetEnumerator (); }
        IEnumerator IEnumerable.GetEnumerator () { return GetEnumerator (); }
        }

    /// <summary>The classes of the schemas of a repository, for reading queries written against it.</summary>
    public class SchemaContext
        {
        public SchemaContext (IEnumerable<IECSchema> schemas) { Schemas = new List<IECSchema> (schemas); }
        public List<IECSchema> Schemas { get; private set; }

        public IECClass FindClass (string schemaName, string className)
            {
            IECSchema schema = Schemas.FirstOrDefault (s => s.Name == schemaName) ?? Schemas.FirstOrDefault ();
            return null == schema ? null : schema[className];
            }
        }

    public class PersistenceService
        {
        public PageableContainer<IECInstance> ExecuteQuery (RepositoryConnection connection, ECQuery query, int maxResults)
            {
            List<IECInstance> results = new List<IECInstance> ();
            foreach (SearchClass searchClass in query.SearchClasses)
                results.AddRange (connection.Repository.GetInstances (searchClass.Class, searchClass.IsPolymorphic));
            if (maxResults > 0 && results.Count > maxResults)
                results.RemoveRange (maxResults, results.Count - maxResults);
            return new PageableContainer<IECInstance> (connection, results.Count, -1, results);
            }

        public SchemaContext GetSchemaContext (RepositoryConnection connection)
            {
            return new SchemaContext (connection.Repository.Schemas);
            }

        public PersistenceServicePolicy GetProviderPolicy (string ecPluginID, IExtendedParameters parameters)
            {
            return new PersistenceServicePolicy (null != ECPluginRegistry.Find (ecPluginID));
            }

        public PersistenceServicePolicy GetRepositoryPolicy (RepositoryIdentifier identifier, IExtendedParameters parameters)
            {
            return GetProviderPolicy (identifier.ECPluginID, parameters);
            }

        public PersistenceServicePolicy GetRepositoryConnectionPolicy (RepositoryConnection connection, IExtendedParameters parameters)
            {
            return new PersistenceServicePolicy (null != connection && connection.IsOpen);
            }

        public PersistenceServicePolicy GetClassPolicy (RepositoryConnection connection, IECClass ecClass, IExtendedParameters parameters)
            {
            return new PersistenceServicePolicy (null != connection && null != connection.Repository.FindSchema (null == ecClass.Schema ? null : ecClass.Schema.Name));
            }

        /// <summary>Runs the operation sequence on each instance, reporting each result to the controller.</summary>
        public void ExecuteOperations (RepositoryConnection connection, IEnumerable<IECInstance> instances, string comment, OperationSequence sequence,
                                       int flags, WriteModifiers modifiers, BatchExecutionController<IECInstance> controller, IExtendedParameters parameters)
            {
            foreach (IECInstance instance in instances.ToList ())
                {
                if (null != controller && !controller.Continue ())
                    break;
                ExecutionResult<IECInstance> result;
                try
                    {
                    IECInstance written = instance;
                    foreach (Operation operation in sequence.Operations)
                        written = operation.Execute (connection.Repository, instance);
                    result = new ExecutionResult<IECInstance> (written, null);
                    }
                catch (Exception e)
                    {
                    result = new ExecutionResult<IECInstance> (instance, new ExecutionError (e));
                    }
                if (null != controller)
                    controller.Report (result);
                }
            }

        /// <summary>Writes a change set: inserts and updates, then deletes.</summary>
        public void CommitChangeSet (RepositoryConnection connection, IChangeSet changeSet, string comment, WriteModifiers modifiers,
                                     object arg1, object arg2, BatchExecutionController<IECInstance> controller, IExtendedParameters parameters)
            {
            ExecuteOperations (connection, changeSet.InsertedOrUpdated, comment, OperationSequenceHelper.CreateSequence (new InsertOrUpdateOperation (false)), 0, modifiers, controller, parameters);
            ExecuteOperations (connection, changeSet.Deleted, comment, OperationSequenceHelper.CreateSequence (new DeleteOperation (false)), 0, modifiers, controller, parameters);
            }
        }

    public static class PersistenceServiceFactory
        {
        private static readonly PersistenceService s_service = new PersistenceService ();
        public static PersistenceService GetService () { return s_service; }
        }

    /// <summary>Instances to write and to delete.</summary>
    public interface IChangeSet
        {
        IEnumerable<IECInstance> InsertedOrUpdated { get; }
        IEnumerable<IECInstance> Deleted { get; }
        }
    }

namespace Bentley.EC.Persistence.Operations
    {
    public abstract class Operation
        {
        protected Operation (bool failIfMissing) { FailIfMissing = failIfMissing; }
        public bool FailIfMissing { get; private set; }

        protected static ECKey KeyOf (IECInstance instance) { return new ECKey (instance); }

        /// <summary>Writes the instance into the repository (a copy, related to the repository's own instances).</summary>
        internal abstract IECInstance Execute (ECRepository repository, IECInstance instance);

        protected static IECInstance Copy (ECRepository repository, IECInstance instance)
            {
            IECClass ecClass = null;
            IECSchema schema = repository.FindSchema (null == instance.ClassDefinition.Schema ? null : instance.ClassDefinition.Schema.Name);
            if (null != schema)
                ecClass = schema[instance.ClassDefinition.Name];
            if (null == ecClass)
                throw new InvalidOperationException ("Class " + instance.ClassDefinition.Name + " is not in the target repository.");
            IECInstance copy;
            IECRelationshipInstance relationship = instance as IECRelationshipInstance;
            if (null != relationship)
                {
                IECInstance source = Find (repository, relationship.Source);
                IECInstance target = Find (repository, relationship.Target);
                if (null == source || null == target)
                    throw new InvalidOperationException ("The related instances of " + instance.InstanceId + " are not in the target repository.");
                copy = new ECRelationshipInstance ((IECRelationshipClass)ecClass, source, target);
                }
            else
                copy = new ECInstance (ecClass);
            copy.InstanceId = instance.InstanceId;
            foreach (IECPropertyValue value in instance.Values)
                {
                IECPropertyValue targetValue = copy.FindPropertyValue (value.AccessString, true, false, false);
                if (null != targetValue)
                    targetValue.NativeValue = value.NativeValue;
                }
            return copy;
            }

        private static IECInstance Find (ECRepository repository, IECInstance instance)
            {
            IECInstance found;
            return null != instance && repository.Instances.TryGetValue (KeyOf (instance), out found) ? found : null;
            }

        protected static void Remove (ECRepository repository, IECInstance instance)
            {
            IECInstance existing;
            if (!repository.Instances.TryGetValue (KeyOf (instance), out existing))
                return;
            foreach (IECRelationshipInstance relationship in existing.GetRelationshipInstances ().ToList ())
                {
                if (relationship == existing)
                    continue;
                repository.Instances.Remove (KeyOf (relationship));
                if (null != relationship.Source) relationship.Source.GetRelationshipInstances ().Remove (relationship);
                if (null != relationship.Target) relationship.Target.GetRelationshipInstances ().Remove (relationship);
                }
            IECRelationshipInstance self = existing as IECRelationshipInstance;
            if (null != self)
                {
                if (null != self.Source) self.Source.GetRelationshipInstances ().Remove (self);
                if (null != self.Target) self.Target.GetRelationshipInstances ().Remove (self);
                }
            repository.Instances.Remove (KeyOf (existing));
            }

        protected static IECInstance Write (ECRepository repository, IECInstance instance)
            {
            IECInstance copy = Copy (repository, instance);
            IECInstance existing;
            if (repository.Instances.TryGetValue (KeyOf (copy), out existing))
                {
                foreach (IECRelationshipInstance relationship in existing.GetRelationshipInstances ())
                    if (!(copy is IECRelationshipInstance) && !copy.GetRelationshipInstances ().Contains (relationship))
                        {
                        copy.GetRelationshipInstances ().Add (relationship);
                        if (relationship.Source == existing) relationship.Source = copy;
                        if (relationship.Target == existing) relationship.Target = copy;
                        }
                if (copy is IECRelationshipInstance)
                    Remove (repository, existing);
                }
            repository.Put (copy);
            return copy;
            }

        protected static bool Exists (ECRepository repository, IECInstance instance)
            {
            return repository.Instances.ContainsKey (KeyOf (instance));
            }
        }

    public class InsertOperation : Operation
        {
        public InsertOperation (bool failIfMissing) : base (failIfMissing) { }
        internal override IECInstance Execute (ECRepository repository, IECInstance instance)
            {
            if (Exists (repository, instance))
                throw new InvalidOperationException ("Instance " + instance.InstanceId + " already exists.");
            return Write (repository, instance);
            }
        }

    public class UpdateOperation : Operation
        {
        public UpdateOperation (bool failIfMissing) : base (failIfMissing) { }
        internal override IECInstance Execute (ECRepository repository, IECInstance instance)
            {
            if (!Exists (repository, instance))
                throw new InvalidOperationException ("Instance " + instance.InstanceId + " does not exist.");
            return Write (repository, instance);
            }
        }

    public class InsertOrUpdateOperation : Operation
        {
        public InsertOrUpdateOperation (bool failIfMissing) : base (failIfMissing) { }
        internal override IECInstance Execute (ECRepository repository, IECInstance instance) { return Write (repository, instance); }
        }

    public class DeleteOperation : Operation
        {
        public DeleteOperation (bool failIfMissing) : base (failIfMissing) { }
        internal override IECInstance Execute (ECRepository repository, IECInstance instance)
            {
            if (FailIfMissing && !Exists (repository, instance))
                throw new InvalidOperationException ("Instance " + instance.InstanceId + " does not exist.");
            Remove (repository, instance);
            return instance;
            }
        }

    /// <summary>Drops the file behind a file-backed instance; the in-memory repositories back no files.</summary>
    public class RemoveBackingFileOperation : Operation
        {
        public RemoveBackingFileOperation (bool failIfMissing) : base (failIfMissing) { }
        internal override IECInstance Execute (ECRepository repository, IECInstance instance) { return instance; }
        }

    public class OperationSequence
        {
        public OperationSequence (IEnumerable<Operation> operations) { Operations = new List<Operation> (operations); }
        public List<Operation> Operations { get; private set; }
        }

    public static class OperationSequenceHelper
        {
        public static OperationSequence CreateSequence (params Operation[] operations) { return new OperationSequence (operations); }
        }
    }
