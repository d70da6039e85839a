/*
 * Serves EC schema lookups, queries, commits and policy answers for a repository connection that
 * has a SQL session, found per connection through GetSession. The query and commit entry points
 * check their arguments, look up the session, and return null or do nothing when the connection
 * has none. Queries either go to a QueryEngine or, for the standard instance-count class, are
 * answered by counting rows class by class. Commits turn a change set or a container into
 * dictionaries keyed by class name and instance id through InstanceOrderManager, then pass them to
 * CommitEngine objects, with change events held back until all work is done. Policy answers are
 * given at provider, repository, connection, class and instance level; class-level answers are
 * found by asking the SQL builder for the statements of each operation.
 */
using System;
using System.Collections.Generic;

#region Bentley BaseSQLPlugin

using Bentley.Exceptions;
using Bentley.EC.Persistence;
using Bentley.EC.SchemaMappingAPI;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.SchemaMapping;
using Bentley.EC.SchemaMapping.SQLBuilder;
using Bentley.EC.SQLAdapter;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Standards;

using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Dependency;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Repository;

using Bentley.Collections;
using Bentley.Collections.Generic;

#endregion

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Subclasses can override CreateQueryEngine, CreateCommitEngine and GetSession; every query,
    /// commit and policy path below reaches the session and the engines only through these three
    /// methods, so changing one of them changes all callers.
    /// </summary>
    [CLSCompliant (false)]
    public class BaseSqlDbPersistenceProvider : PersistenceProvider
        {
        #region Protected virtual methods

        /// <summary>
        /// ExecuteQuery uses the engine it returns twice: its Count sizes the QueryResults, and the
        /// engine itself is the supplier that yields the instances.
        /// </summary>
        protected virtual QueryEngine CreateQueryEngine (ECQuery query, SQLSession session)
            {
            return new QueryEngine (query, session);
            }

        /// <summary>
        /// Binds the new engine to the plugin ID of the connection's session and to the caller's
        /// batch controller. CommitChangeSet calls this once per phase, so insert, update and
        /// delete each get their own engine.
        /// </summary>
        protected virtual CommitEngine CreateCommitEngine (SQLPersistenceProvider spp, RepositoryConnection connection, BatchExecutionController<IECInstance> batchExecutionController)
            {
            return new CommitEngine (spp, GetECPluginIdentifier(connection.Session).ECPluginID, null, null, batchExecutionController);
            }

        #endregion

        #region Session management

        /// <summary>
        /// Looks the session up in the shared SessionRegistry by connection. Callers take a null
        /// result to mean the connection has no SQL session, and they return null or do nothing
        /// instead of throwing.
        /// </summary>
        protected virtual SQLSession GetSession (RepositoryConnection connection)
            {
            return SessionRegistry.Instance[connection];
            }

        #endregion

        #region PersistenceProvider

        /// <summary>
        /// Collects the full names of the schemas the analyzer reports for the session's schema, in
        /// the order the analyzer returns them. A null connection or a session that is no longer
        /// valid throws, both passed through ThrowingPolicy.Apply; a connection without a SQL
        /// session yields null, not an empty array.
        /// </summary>
        public override string[] GetLocalSchemaNames (RepositoryConnection connection)
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            // The null check above must come first, because this line reads connection.Session.
            if (!connection.Session.IsValid)
                throw ThrowingPolicy.Apply (new ClosedRepositoryException (connection.Session, connection.RepositoryIdentifier));

            SQLSession session = GetSession (connection);
            if (null == session)
                return null;

            // Schema analyzer refers schemas only of the session,
            // lets add in session context, however, schemas that are refered by the schema.
            IECSchema[] schemas = ECSchemaAnalyzer.GetAllReferencedSchemas (session.Schema.FullName, null);
            List<string> schemaNames = new List<string> ();
            foreach (IECSchema schema in schemas)
                {
                schemaNames.Add (schema.FullName);
                }

            return schemaNames.ToArray ();
            }

        /// <summary>
        /// Matches the requested full name first against the session's own schema, then against
        /// each schema the analyzer reports, and returns null when none matches or when the
        /// connection has no SQL session. The comparison is the ordinal, case-sensitive string
        /// equality of ==, so a name that differs only in case is not found.
        /// </summary>
        public override IECSchema GetSchema (RepositoryConnection connection, string schemaFullName)
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            // An empty name is also reported with ArgumentNullException, not with
            // ArgumentException.
            if (string.IsNullOrEmpty (schemaFullName))
                throw ThrowingPolicy.Apply (new ArgumentNullException ("schemaFullName"));

            if (!connection.Session.IsValid)
                throw ThrowingPolicy.Apply (new ClosedRepositoryException (connection.Session, connection.RepositoryIdentifier));

            SQLSession session = GetSession (connection);
            if (null == session)
                return null;

            // The session's own schema is answered here without asking the analyzer.
            if (session.Schema.FullName == schemaFullName)
                return session.Schema;

            // Schema analyzer refers schemas only of the session,
            // lets add in session context, however, schemas that are refered by the schema.
            IECSchema[] schemas = ECSchemaAnalyzer.GetAllReferencedSchemas (session.Schema.FullName, null);
            foreach (IECSchema schema in schemas)
                {
                if (schema.FullName == schemaFullName)
                    return schema;
                }

            return null;
            }

        /// <summary>
        /// Chooses one of two paths by the first search class of the query: the standard
        /// instance-count class is answered by counting rows per class, and any other class goes to
        /// a QueryEngine. The query must carry at least one search class, since the first one is
        /// read without a check.
        /// </summary>
        public override QueryResults ExecuteQuery
            (
            RepositoryConnection connection,
            ECQuery query,
            int pageSize,
            LoadModifiers loadModifiers,
            IExtendedParameters extendedParameters
            )
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            if (null == query)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("query"));

            SQLSession session = GetSession (connection);
            if (null == session)
                return null;

            if (ECClassHelper.AreEqual (query.SearchClasses[0].Class, StandardClassesHelper.InstanceCountClass))
                {
                // The count instances are built eagerly, so their number is known before the
                // results object is created, and a forward-only cursor over the list is enough.
                var instances = CountInstances (connection, query);
                return new QueryResults (connection,
                                         instances.Count,
                                         pageSize,
                                         new ForwardCursorDataSupplier<IECInstance> (instances),
                                         query);
                }

            QueryEngine queryEngine = CreateQueryEngine (query, session);

            // The engine is passed both as the source of the total count and as the data supplier.
            QueryResults returnValue = new QueryResults (connection,
                                                         queryEngine.Count,
                                                         pageSize,
                                                         queryEngine,
                                                         query);
            // The empty loop walks every page of the results once, so any loading the enumeration
            // triggers happens here, before the results reach the caller.
            foreach (IECInstance dummy in returnValue.ElementsInAllPages)
                {
                }

            return returnValue;
            }

        /// <summary>
        /// Builds one instance-count instance per candidate class and keeps those the where clause
        /// accepts. A MaxResults of 0 returns an empty list at once, -1 means no limit, and any
        /// other value caps the list; for example, with a cap of 2 and five candidate classes that
        /// all match, the loop stops before counting the third class.
        /// </summary>
        private List<IECInstance> CountInstances (RepositoryConnection connection, ECQuery query)
            {
            List<IECInstance> instances = new List<IECInstance> ();

            int maxResults = query.MaxResults;
            if (0 == maxResults)
                return instances;

            IECClass[] ecClasses;
            WhereCriteria whereClause = query.WhereClause;
            // For particular constraining criteria, there is no need to iterate through all instances.
            if (!InstanceCountHelper.IsClassConstrained (connection, whereClause, out ecClasses))
                {
                // Otherwise every class of every local schema becomes a candidate, found through
                // GetLocalSchemaNames and GetSchema.
                List<IECClass> ecClassesList = new List<IECClass> ();
                string[] schemaNames = this.GetLocalSchemaNames (connection);
                object schemaContext = PersistenceServiceFactory.GetService ().GetSchemaContext (connection);
                // If the connection has no local schema names or no schema context, the candidate
                // list stays empty and the method returns no instances. The context is only tested
                // for null here.
                if (null != schemaNames && null != schemaContext)
                    {
                    foreach (string schemaName in schemaNames)
                        {
                        // Gets the schema from the connection, which means that the schema is associated with the context of the connection.
                        IECSchema schema = GetSchema (connection, schemaName);
                        if (null != schema)
                            {
                            foreach (IECClass ecClass in schema.GetClasses ())
                                {
                                ecClassesList.Add (ecClass);
                                }
                            }
                        }
                    }

                ecClasses = ecClassesList.ToArray ();
                }

            // Only -1 turns off the cap. Any other negative value makes the check below true on
            // the first pass, so, for example, -2 yields an empty list.
            bool enforceMatch = -1 != maxResults;
            foreach (IECClass ecClass in ecClasses)
                {
                // The cap is checked before counting, so classes past the cap never reach the
                // database.
                if (enforceMatch && instances.Count >= maxResults)
                    break;

                int instancesCount = CountInstances (connection, ecClass);
                IECInstance instanceCount = StandardClassesHelper.CreateInstanceCountInstance (ecClass.Schema.FullName, ecClass.Name, instancesCount);
                // The where clause is evaluated against the count instance built above, after the
                // count is taken, so a class is still counted even when its instance is then left
                // out.
                if (EvaluationHelper.IsMatch (null, instanceCount, whereClause))
                    instances.Add (instanceCount);
                }

            return instances;
            }

        /// <summary>
        /// Returns 0 for a class that has no class map or whose map is inactive, and otherwise the
        /// provider's row count for the class's full name. The session is not checked for null
        /// here; this method is reached only from the query path above, which has already found a
        /// session for the same connection.
        /// </summary>
        private int CountInstances (RepositoryConnection connection, IECClass ecClass)
            {
            SQLSession session = GetSession (connection);
            ECClassMap classMap = null;
            // ContainsMap guards the indexer, so an unmapped class becomes a null map instead of a
            // failed lookup.
            if (session.SQLPersistenceProvider.SchemaMap.ClassMaps.ContainsMap (ECClassMap.ClassFullName (ecClass)))
                classMap = session.SQLPersistenceProvider.SchemaMap.ClassMaps[ECClassMap.ClassFullName (ecClass)];
            if (null == classMap || States.Inactive == classMap.State)
                return 0;

            return session.SQLPersistenceProvider.InstancesCount (null, ECClassMap.ClassFullName (ecClass));
            }

        /// <summary>
        /// Splits the change set into six keyed groups, then commits inserts, updates and deletes
        /// in that order, each with a fresh CommitEngine and all sharing one event context. A null
        /// connection or change set throws; a connection without a SQL session returns without
        /// doing anything.
        /// </summary>
        public override void CommitChangeSet
            (
            RepositoryConnection connection,
            ChangeSet changeSet,
            string comments,
            WriteModifiers writeModifiers,
            IList<ECOperation> preCommitSequence,
            IList<ECOperation> postCommitSequence,
            BatchExecutionController<IECInstance> batchExecutionController,
            IExtendedParameters extendedParameters
            )
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            if (null == changeSet)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("changeSet"));

            SQLSession session = GetSession (connection);
            if (null == session)
                return;

            // One context spans all three phases, so the events they raise go to a single change
            // event manager and are triggered together with an unspecified classification.
            InstanceChangeEventContext eventContext = new InstanceChangeEventContext (connection);

            //Suppress events
            eventContext.ChangeEventManager.SuppressEventTrigger = true;

            Dictionary<string, IECInstance> added, modified, removed;
            Dictionary<string, IECRelationshipInstance> relAdded, relModified, relRemoved;

            // Each group is keyed by class name and instance id; elements in a state other than
            // added, changed or deleted are left out.
            InstanceOrderManager.ParseChangeSet (changeSet,
                                                 out added, out relAdded,
                                                 out modified, out relModified,
                                                 out removed, out relRemoved);

            // Instances and relationship instances of one state are committed together, in the
            // order insert, update, delete.
            CommitEngine commitEngine = CreateCommitEngine (session.SQLPersistenceProvider, connection, batchExecutionController);
            commitEngine.CommitChanges (PersistenceOperation.Insert, added, relAdded, eventContext);

            commitEngine = CreateCommitEngine (session.SQLPersistenceProvider, connection, batchExecutionController);
            commitEngine.CommitChanges (PersistenceOperation.Update, modified, relModified, eventContext);

            commitEngine = CreateCommitEngine (session.SQLPersistenceProvider, connection, batchExecutionController);
            commitEngine.CommitChanges (PersistenceOperation.Delete, removed, relRemoved, eventContext);

            //Stop suppressing events
            eventContext.ChangeEventManager.SuppressEventTrigger = false;
            //Send events
            eventContext.ChangeEventManager.TriggerInstanceChangedEvent (ChangeClassification.Unspecified);

            eventContext.Dispose ();
            }

        /// <summary>
        /// Applies exactly one operation to every instance in the container and to all instances
        /// reachable from them through relationship instances, as collected by
        /// ParsePageableContainer. Events are handled as in CommitChangeSet: held back during the
        /// commit and triggered once afterwards.
        /// </summary>
        public override void ExecuteOperations
            (
            RepositoryConnection connection,
            PageableContainer<IECInstance> container,
            string comments,
            IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers,
            WriteModifiers writeModifiers,
            BatchExecutionController<IECInstance> batchExecutionController,
            IExtendedParameters extendedParameters
            )
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            if (null == container)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("container"));

            SQLSession session = GetSession (connection);
            if (null == session)
                return;

            // A sequence with zero or several operations is rejected. This check comes after the
            // session lookup, so with no SQL session the method returns before the sequence is
            // looked at.
            if (operationSequence.Count != 1)
                throw ThrowingPolicy.Apply (new ArgumentException (LocalizedStrings.OperationSequenceCouldContainOnlyOneItem, "operationSequence"));

            InstanceChangeEventContext eventContext = new InstanceChangeEventContext (connection);

            //Suppress events
            eventContext.ChangeEventManager.SuppressEventTrigger = true;

            ECOperation operation = operationSequence[0];

            Dictionary<string, IECInstance> instances;
            Dictionary<string, IECRelationshipInstance> relationshipInstances;

            // Because relationships are followed, an operation applied to one instance also
            // reaches the related instances and the relationship instances that link them.
            InstanceOrderManager.ParsePageableContainer (container, out instances, out relationshipInstances);

            CommitEngine commitEngine = CreateCommitEngine (session.SQLPersistenceProvider, connection, batchExecutionController);
            commitEngine.CommitChanges (operation, instances, relationshipInstances, eventContext);

            //Stop suppressing events
            eventContext.ChangeEventManager.SuppressEventTrigger = false;
            //Send events
            eventContext.ChangeEventManager.TriggerInstanceChangedEvent (ChangeClassification.Unspecified);

            eventContext.Dispose ();
            }

        /// <summary>
        /// Runs the query and applies the operation sequence to its results through the container
        /// overload above; the using block disposes the results once the operations finish, or when
        /// they throw.
        /// </summary>
        public override void ExecuteOperations
            (
            RepositoryConnection connection,
            ECQuery query,
            string comments,
            IList<ECOperation> operationSequence,
            LoadModifiers loadModifiers,
            WriteModifiers writeModifiers,
            BatchExecutionController<IECInstance> batchExecutionController,
            IExtendedParameters extendedParameters
            )
            {
            if (null == connection)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("connection"));

            if (null == query)
                throw ThrowingPolicy.Apply (new ArgumentNullException ("query"));

            SQLSession session = GetSession (connection);
            if (null == session)
                return;

            using (QueryResults queryResults = ExecuteQuery (connection, query, -1, loadModifiers, extendedParameters))
                {
                // The results object itself serves as the container, so the operations cover every
                // instance the query returns across all pages.
                ExecuteOperations
                    (
                    connection,
                    queryResults,
                    comments,
                    operationSequence,
                    loadModifiers,
                    writeModifiers,
                    batchExecutionController,
                    extendedParameters
                    );
                }
            }

        /// <summary>
        /// Returns the same identifier for any session; the session argument is not read, which is
        /// why the policy methods below pass null.
        /// </summary>
        public override ECPluginIdentifier GetECPluginIdentifier (ECSession session)
            {
            return new ECPluginIdentifier ("Bentley.SQLECPlugin", Constants.ECPluginDisplayName);
            }

        /// <summary>
        /// Turns on each requested provider-level capability and leaves unrequested ones unchanged;
        /// nothing here is ever set to false.
        /// </summary>
        public override void GetProviderPolicy (PersistenceServicePolicy policy, ICollection<string> policyAssertions, IExtendedParameters extendedParameters)
            {
            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Selectable))
                policy.Selectable = new PolicyAssertion (true);

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Updateable))
                policy.Updateable = new PolicyAssertion (true);

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Insertable))
                policy.Insertable = new PolicyAssertion (true);

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Deleteable))
                policy.Deleteable = new PolicyAssertion (true);

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.SupportsMaxResults))
                policy.SupportsMaxResults = new PolicyAssertion (true);

            // Instance, preview and changing events with property differences are offered, and
            // relationship changes are reported as a delete followed by an add; dependency,
            // resource and undo/redo events are not offered.
            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.SupportsInstanceChangeEvents))
                {
                InstanceChangeEventsPolicyAssertion policyAssertion = new InstanceChangeEventsPolicyAssertion (true);
                policyAssertion.SupportsInstancesInEvents = true;
                policyAssertion.SupportsInstanceChangePreviewEvents = true;
                policyAssertion.SupportsInstanceChangingEvents = true;
                policyAssertion.GeneratesPropertyValueDifferences = true;
                policyAssertion.PerformsRelationshipModificationAsDeleteFollowedByAdd = true;
                policyAssertion.SupportsDependencyEvents = false;
                policyAssertion.SupportsResourceChangeEvents = false;
                policyAssertion.SupportsUndoRedoEvents = false;
                policy.SupportsInstanceChangeEvents = policyAssertion;
                }
            }

        /// <summary>
        /// Answers only for repositories whose plugin ID equals this provider's; for any other
        /// repository the policy is left untouched.
        /// </summary>
        public override void GetRepositoryPolicy
            (
            PersistenceServicePolicy policy,
            RepositoryIdentifier repositoryIdentifier,
            ICollection<string> policyAssertions,
            IExtendedParameters extendedParameters
            )
            {
            ECPluginIdentifier pluginIdentifier = GetECPluginIdentifier (null);
            // GetECPluginIdentifier is virtual, so an override could return null, and then no
            // policy is reported.
            if (null == pluginIdentifier)
                return;

            if (repositoryIdentifier.ECPluginID != pluginIdentifier.ECPluginID)
                return;

            GetProviderPolicy (policy, policyAssertions, extendedParameters);
            }

        /// <summary>
        /// Reports repository-level policy only for connections that have a SQL session.
        /// </summary>
        public override void GetRepositoryConnectionPolicy
            (
            PersistenceServicePolicy policy,
            RepositoryConnection repositoryConnection,
            ICollection<string> policyAssertions,
            IExtendedParameters extendedParameters
            )
            {
            SQLSession session = GetSession (repositoryConnection);
            if (null == session)
                return;

            GetRepositoryPolicy (policy, repositoryConnection.RepositoryIdentifier, policyAssertions, extendedParameters);
            }

        /// <summary>
        /// Reports class-level capabilities in stages and returns at the first stage that fails:
        /// SQL session, plugin ID match, the instance-count class, an active class map, both end
        /// mappings for a relationship map, and a SQL builder for the map's database. Each
        /// remaining requested assertion is then set only if the builder can produce statements for
        /// that operation.
        /// </summary>
        public override void GetClassPolicy
            (
            PersistenceServicePolicy policy,
            RepositoryConnection repositoryConnection,
            IECClass ecClass,
            ICollection<string> policyAssertions,
            IExtendedParameters extendedParameters
            )
            {
            SQLSession session = GetSession (repositoryConnection);
            if (null == session)
                return;

            ECPluginIdentifier pluginIdentifier = GetECPluginIdentifier (null);
            if (null == pluginIdentifier)
                return;

            if (repositoryConnection.RepositoryIdentifier.ECPluginID != pluginIdentifier.ECPluginID)
                return;

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.SelectablePolymorphically))
                {
                // Polymorphic selectability is decided before any class map is looked at, so it
                // can be reported for a class that has no active map.
                bool ev = PolymorphismHelper.IsSelectablePolymorphically (ecClass, session.PolymorphismHelper.ECSchemaAnalyzer, this, repositoryConnection, extendedParameters);
                if (ev)
                    policy.SelectablePolymorphically = new PolicyAssertion (true);
                }

            #region ECQuerySelect

            // The instance-count class is only selectable, matching the counting path of
            // ExecuteQuery, and no other assertion is set for it.
            if (ECClassHelper.AreEqual (ecClass, StandardClassesHelper.InstanceCountClass))
                {
                policy.Selectable = new PolicyAssertion (true);
                return;
                }

            ECClassMap map = null;
            if (session.SQLPersistenceProvider.SchemaMap.ClassMaps.ContainsMap (ECClassMap.ClassFullName (ecClass)))
                map = session.SQLPersistenceProvider.SchemaMap.ClassMaps[ECClassMap.ClassFullName (ecClass)];

            if (null == map || States.Inactive == map.State)
                return;

            // Both ends stay null for an ordinary class map and are passed on as null to the
            // statement probes.
            ECClassMap sourceMap = null, targetMap = null;
            ECRelationshipMap relMap = map as ECRelationshipMap;
            if (null != relMap)
                {
                // A relationship map that is attached to a class which is not a relationship class
                // gets no capabilities.
                if (!(ecClass is IECRelationshipClass))
                    return;

                // A relationship map needs a mapping for both its source and its target before any
                // operation is probed.
                session.PolymorphismHelper.FindAnySourceAndTargetMapping (relMap, out sourceMap, out targetMap);
                if (null == sourceMap || null == targetMap)
                    return;
                }

            SQLStatementBuilder builder;
            try
                {
                // Any exception while getting the builder for the map's database is taken to mean
                // the class supports nothing further.
                builder = session.SQLPersistenceProvider.GetSQLBuilder (map.DatabaseName);
                }
            catch
                {
                return;
                }

            if (null == builder)
                return;

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Selectable))
                {
                bool ecQuerySelect = SupportsClassPolicy (builder, CommitOperationType.ECQuerySelect, map, sourceMap, targetMap);
                if (ecQuerySelect)
                    policy.Selectable = new PolicyAssertion (true);
                }

            #endregion

            #region ECCommitInsert

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Insertable))
                {
                bool ecCommitInsert = SupportsClassPolicy (builder, CommitOperationType.ECCommitInsert, map, sourceMap, targetMap);
                if (ecCommitInsert)
                    policy.Insertable = new PolicyAssertion (true);
                }

            #endregion

            #region ECCommitUpdate

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Updateable))
                {
                bool ecCommitUpdate = SupportsClassPolicy (builder, CommitOperationType.ECCommitUpdate, map, sourceMap, targetMap);
                if (ecCommitUpdate)
                    policy.Updateable = new PolicyAssertion (true);
                }

            #endregion

            #region ECCommitDelete

            if (policyAssertions.Contains (PersistenceServicePolicy.PolicyAssertionNames.Deleteable))
                {
                bool ecCommitDelete = SupportsClassPolicy (builder, CommitOperationType.ECCommitDelete, map, sourceMap, targetMap);
                if (ecCommitDelete)
                    policy.Deleteable = new PolicyAssertion (true);
                }

            #endregion
            }

        /// <summary>
        /// Probes support by asking the builder for the statements of one operation type and
        /// discarding them: a normal return means supported, and any exception means not supported.
        /// The source and target maps are null for classes that are not relationships.
        /// </summary>
        static private bool SupportsClassPolicy (SQLStatementBuilder builder, CommitOperationType type, ECClassMap cMap, ECClassMap sMap, ECClassMap tMap)
            {
            try
                {
                builder.GetStatementsByType (type, cMap, sMap, tMap);
                return true;
                }
            catch
                {
                return false;
                }
            }

        /// <summary>
        /// Resolves the key's schema through GetSchema, so an empty schema name or a closed session
        /// throws there, and an unknown schema reports nothing; the class is then looked up by name
        /// in that schema.
        /// </summary>
        public override void GetInstancePolicy
            (
            PersistenceServicePolicy policy,
            RepositoryConnection repositoryConnection,
            ECTypedKey typedKey,
            ICollection<string> policyAssertions,
            IExtendedParameters extendedParameters
            )
            {
            IECSchema schema = GetSchema (repositoryConnection, typedKey.SchemaName);
            if (null == schema)
                return;

            GetClassPolicy (policy, repositoryConnection, schema.GetClass (typedKey.ClassName), policyAssertions, extendedParameters);
            }

        /// <summary>
        /// Uses the instance's own class definition, so no schema lookup is needed.
        /// </summary>
        public override void GetInstancePolicy
            (
            PersistenceServicePolicy policy,
            RepositoryConnection repositoryConnection,
            IECInstance instance,
            ICollection<string> policyAssertions,
            IExtendedParameters extendedParameters
            )
            {
            GetClassPolicy (policy, repositoryConnection, instance.ClassDefinition, policyAssertions, extendedParameters);
            }

        #endregion
        }

    /// <summary>
    /// Static helpers that gather instances into dictionaries keyed by class name, a colon and the
    /// instance id; the private constructor keeps the type from being created.
    /// </summary>
    internal class InstanceOrderManager
        {
        private InstanceOrderManager ()
            {
            }

        /// <summary>
        /// One tracker is shared by all roots, so an instance reachable from several container
        /// elements is visited and added only once.
        /// </summary>
        internal static void ParsePageableContainer
            (
            PageableContainer<IECInstance> container,
            out Dictionary<string, IECInstance> instances,
            out Dictionary<string, IECRelationshipInstance> relationshipInstances)
            {
            instances = new Dictionary<string, IECInstance> ();
            relationshipInstances = new Dictionary<string, IECRelationshipInstance> ();
            ProcessedInstanceTracker tracker = new ProcessedInstanceTracker ();

            foreach (IECInstance instance in container.ElementsInAllPages)
                {
                AddRootInstance (instances, relationshipInstances, instance, tracker);
                }
            }

        /// <summary>
        /// Adds the instance, then each of its relationship instances, then recurses depth-first
        /// into the other end of each relationship. With A and B linked by one relationship R, A is
        /// added, R is added, B is visited and added, R is found already keyed, and the walk back
        /// to A returns at once because A is marked. Recursion depth grows with the length of the
        /// relationship chain.
        /// </summary>
        internal static void AddRootInstance
            (
            Dictionary<string, IECInstance> instancesCollection,
            Dictionary<string, IECRelationshipInstance> relationshipInstancesCollection,
            IECInstance rootInstance,
            ProcessedInstanceTracker tracker
            )
            {
            if (tracker.IsProcessed (rootInstance))
                return;

            // Marking the instance before the walk is what lets a cycle back to it stop.
            tracker.MarkProcessed (rootInstance);

            // The key holds the class name without its schema; when a key is already present, the
            // first instance stays and later ones are skipped.
            string rootInstanceKey = rootInstance.ClassDefinition.Name + ":" + rootInstance.InstanceId;

            if (!instancesCollection.ContainsKey (rootInstanceKey))
                instancesCollection.Add (rootInstanceKey, rootInstance);

            IECRelationshipInstanceCollection relInstances = rootInstance.GetRelationshipInstances ();
            // An instance without a relationship collection ends the walk at that instance.
            if (null == relInstances)
                return;

            foreach (IECRelationshipInstance relInstance in relInstances)
                {
                string key = relInstance.ClassDefinition.Name + ":" + relInstance.InstanceId;

                if (!relationshipInstancesCollection.ContainsKey (key))
                    relationshipInstancesCollection.Add (key, relInstance);

                // Reference equality picks the end opposite the current instance: the target when
                // the current instance is the source, otherwise the source.
                IECInstance relInstanceOtherEnd = (rootInstance == relInstance.Source) ? relInstance.Target : relInstance.Source;

                AddRootInstance (instancesCollection, relationshipInstancesCollection, relInstanceOtherEnd, tracker);
                }
            }

        /// <summary>
        /// Sorts each element of the change set into one of six dictionaries, by whether it is a
        /// relationship instance and by its state, keyed by class name and instance id.
        /// </summary>
        internal static void ParseChangeSet
            (
            ChangeSet changeSet,
            out Dictionary<string, IECInstance> instancesToInsert,
            out Dictionary<string, IECRelationshipInstance> relationshipInstancesToInsert,
            out Dictionary<string, IECInstance> instancesToUpdate,
            out Dictionary<string, IECRelationshipInstance> relationshipInstancesToUpdate,
            out Dictionary<string, IECInstance> instancesToDelete,
            out Dictionary<string, IECRelationshipInstance> relationshipInstancesToDelete
            )
            {
            instancesToInsert = new Dictionary<string, IECInstance> ();
            relationshipInstancesToInsert = new Dictionary<string, IECRelationshipInstance> ();

            instancesToUpdate = new Dictionary<string, IECInstance> ();
            relationshipInstancesToUpdate = new Dictionary<string, IECRelationshipInstance> ();

            instancesToDelete = new Dictionary<string, IECInstance> ();
            relationshipInstancesToDelete = new Dictionary<string, IECRelationshipInstance> ();

            IECRelationshipInstance hasECRelInstance;
            // Here keys combine class name and instance id, as in the container path, and
            // Dictionary.Add throws on a duplicate key within the same state.
            foreach (IECInstance instance in changeSet)
                {
                string key = instance.ClassDefinition.Name + ":" + instance.InstanceId;
                hasECRelInstance = instance as IECRelationshipInstance;
                if (null != hasECRelInstance)
                    {
                    ChangeSetElementState state = changeSet.GetState (instance);
                    // A state other than added, changed or deleted matches no case, and the
                    // element is not committed.
                    switch (state)
                        {
                        case ChangeSetElementState.Added:
                            {
                            relationshipInstancesToInsert.Add (key, hasECRelInstance);
                            break;
                            }
                        case ChangeSetElementState.Changed:
                            {
                            relationshipInstancesToUpdate.Add (key, hasECRelInstance);
                            break;
                            }
                        case ChangeSetElementState.Deleted:
                            {
                            relationshipInstancesToDelete.Add (key, hasECRelInstance);
                            break;
                            }
                        }
                    }
                else
                    {
                    // The same three-way split as above, for ordinary instances.
                    switch (changeSet.GetState (instance))
                        {
                        case ChangeSetElementState.Added:
                            {
                            instancesToInsert.Add (key, instance);
                            break;
                            }
                        case ChangeSetElementState.Changed:
                            {
                            instancesToUpdate.Add (key, instance);
                            break;
                            }
                        case ChangeSetElementState.Deleted:
                            {
                            instancesToDelete.Add (key, instance);
                            break;
                            }
                        }
                    }
                }
            }
        }
    }
