// Stand-in for the maker's exchange engine (Bentley.ECExchange): runs a definition by reading each
// query's instances from the source repository and writing them (and the relationships between
// them) into the target repository; and the analyzer that compares the schemas of the two.
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECExchange
    {
    /// <summary>The steps of an exchange, in order.</summary>
    public enum ExchangeStep { ObtainLock, SuspendChangeTracking, PostQuery, PreCommit, PostCommit, ResumeChangeTracking }

    public class ExchangeProgressEventArgs : EventArgs
        {
        public ExchangeProgressEventArgs (ExchangeStep step, int percent, string message)
            {
            Step = step;
            Percent = percent;
            Message = message;
            }
        public ExchangeStep Step { get; private set; }
        public int Percent { get; private set; }
        public string Message { get; private set; }
        }

    public class ExchangeResult
        {
        public int Written { get; internal set; }
        public List<string> Errors { get; private set; } = new List<string> ();
        public bool Aborted { get; internal set; }
        public bool IsSuccess { get { return 0 == Errors.Count && !Aborted; } }
        }

    public class Engine : IDisposable
        {
        private readonly bool m_ownsConnections;
        private ECSession m_session;
        private volatile bool m_abort;

        public Engine (Definition definition)
            {
            if (null == definition)
                throw new ArgumentNullException ("definition");
            Definition = definition;
            m_ownsConnections = true;
            }

        public Engine (RepositoryConnection sourceConnection, RepositoryConnection targetConnection, Definition definition)
            {
            Definition = definition;
            SourceConnection = sourceConnection;
            TargetConnection = targetConnection;
            }

        public Definition Definition { get; private set; }
        public RepositoryConnection SourceConnection { get; private set; }
        public RepositoryConnection TargetConnection { get; private set; }
        public event EventHandler<ExchangeProgressEventArgs> Progress;

        public List<string> QueryNames { get { return Definition.Queries.Select (q => q.Name).ToList (); } }

        /// <summary>Opens the repositories (creating the target first when the definition asks for it).</summary>
        public void Initialize ()
            {
            Definition.Validate (null, null);
            if (!m_ownsConnections)
                return;
            RepositoryConnectionService service = RepositoryConnectionServiceFactory.GetService ();
            m_session = SessionManager.CreateSession ();
            SourceConnection = service.Open (m_session, Definition.Source.RepositoryIdentifier, Definition.Source.ConnectionInfo, null);
            RepositoryCreationInfo creation = Definition.Target.CreationInfo;
            TargetConnection = (null != creation && creation.CreateOnExchange)
                ? service.Create (m_session, Definition.Target.RepositoryIdentifier, Definition.Target.ConnectionInfo, creation.Properties)
                : service.Open (m_session, Definition.Target.RepositoryIdentifier, Definition.Target.ConnectionInfo, null);
            }

        public void Uninitialize ()
            {
            if (m_ownsConnections && null != m_session)
                {
                SessionManager.CloseSession (m_session);
                m_session = null;
                SourceConnection = TargetConnection = null;
                }
            }

        public void Dispose () { Uninitialize (); }

        public void Abort () { m_abort = true; }

        public PageableContainer<IECInstance> QuerySourceRepository (string queryName, bool includeRelationships)
            {
            return QueryRepository (SourceConnection, queryName, includeRelationships);
            }

        public PageableContainer<IECInstance> QueryTargetRepository (string queryName, bool includeRelationships)
            {
            return QueryRepository (TargetConnection, queryName, includeRelationships);
            }

        /// <summary>
        /// The instances of a query (with the related instances of the entry point, if given); a child query keeps
        /// those related to its parent's instances, which are selected with the child's entry point.
        /// </summary>
        private List<IECInstance> Select (RepositoryConnection connection, Query query, int depth, RelatedInstanceSelectCriteria entryPoint = null)
            {
            IExtendedParameters context = ExtendedParameters.Create ();
            QueryDeserializationSchemaContext.SetIn (context, PersistenceServiceFactory.GetService ().GetSchemaContext (connection));
            ECQuery ecQuery = query.GetECQuery (context);
            if (null != entryPoint)
                ecQuery.SelectClause.SelectedRelatedInstances.Add (entryPoint);
            List<IECInstance> instances = PersistenceServiceFactory.GetService ().ExecuteQuery (connection, ecQuery, -1).ElementsInAllPages.ToList ();
            if (!query.IsRelated || depth > 16)
                return instances;
            Query parent = Definition.Queries[query.RelatedToQuery];
            if (null == parent)
                return instances;
            entryPoint = parent.FindChildQueryEntryPoints (context).FirstOrDefault (e => e.RelatedClassSpecifier.RelationshipClass.Name == query.RelatedQueryRelationship &&
                                                                                         e.RelatedClassSpecifier.RelatedDirection == query.RelatedQueryDirection);
            HashSet<string> related = new HashSet<string> (Select (connection, parent, depth + 1, entryPoint).SelectMany (p => p.GetRelationshipInstances ()
                .Where (r => r.ClassDefinition.Name == query.RelatedQueryRelationship).Select (r => Key (r.Source) == Key (p) ? r.Target : r.Source)).Select (Key));
            return instances.Where (i => related.Contains (Key (i))).ToList ();
            }

        /// <summary>An instance's class and id: the same item whichever query or provider gave the object.</summary>
        private static string Key (IECInstance instance)
            {
            return instance.ClassDefinition.Name + ":" + instance.InstanceId;
            }

        private PageableContainer<IECInstance> QueryRepository (RepositoryConnection connection, string queryName, bool includeRelationships)
            {
            if (null == connection)
                throw new InvalidOperationException ("The engine is not initialized.");
            Query query = Definition.Queries[queryName];
            if (null == query)
                throw new ArgumentException ("Query '" + queryName + "' is not in definition " + Definition.Name);
            List<IECInstance> instances = Select (connection, query, 0);
            return new PageableContainer<IECInstance> (connection, instances.Count, Definition.Options.QueryPageSize, instances);
            }

        private void Raise (ExchangeStep step, int percent, string message)
            {
            if (null != Progress)
                Progress (this, new ExchangeProgressEventArgs (step, percent, message));
            }

        /// <summary>Copies the instances of every query, then the relationships between copied instances.</summary>
        public ExchangeResult Execute ()
            {
            ExchangeResult result = new ExchangeResult ();
            m_abort = false;
            Initialize ();
            try
                {
                Raise (ExchangeStep.ObtainLock, 0, TargetConnection.RepositoryIdentifier.Location);
                Raise (ExchangeStep.SuspendChangeTracking, 5, null);
                List<IECInstance> selected = new List<IECInstance> ();
                foreach (Query query in Definition.Queries)
                    {
                    foreach (IECInstance instance in QuerySourceRepository (query.Name, true).ElementsInAllPages)
                        if (!selected.Contains (instance))
                            selected.Add (instance);
                    }
                Raise (ExchangeStep.PostQuery, 20, selected.Count.ToString (System.Globalization.CultureInfo.InvariantCulture));
                HashSet<IECInstance> set = new HashSet<IECInstance> (selected);
                List<IECInstance> relationships = selected.SelectMany (i => i.GetRelationshipInstances ()).Distinct ()
                    .Where (r => set.Contains (r.Source) && set.Contains (r.Target)).Cast<IECInstance> ().ToList ();
                List<IECInstance> all = selected.Where (i => !(i is IECRelationshipInstance)).Concat (relationships).ToList ();
                Raise (ExchangeStep.PreCommit, 30, null);
                ECOperation operation = Definition.Options.EnforceInsert ? (ECOperation)new InsertOperation (false) : new InsertOrUpdateOperation (false);
                BatchExecutionController<IECInstance> controller = new BatchExecutionController<IECInstance> (true);
                // A provider may report an item more than once (a relationship as a record and as a relationship): each counts once.
                HashSet<string> done = new HashSet<string> ();
                controller.ExecutionResultAvailable += delegate (object sender, ExecutionResultAvailableEventArgs<IECInstance> args)
                    {
                    bool first = done.Add (Key (args.Result.Item));
                    if (args.Result.IsSuccess)
                        result.Written += first ? 1 : 0;
                    else
                        {
                        if (first) result.Errors.Add (args.Result.Item.InstanceId + ": " + args.Result.Error.ErrorMessage);
                        if (Definition.Options.FailOnError)
                            throw args.Result.Error.InnerException;
                        }
                    if (first) Raise (ExchangeStep.PreCommit, 30 + 60 * done.Count / Math.Max (1, all.Count), args.Result.Item.InstanceId);
                    };
                controller.ContinuingBatch += delegate (object sender, ContinuingBatchEventArgs args) { args.Cancel = m_abort; };
                PersistenceServiceFactory.GetService ().ExecuteOperations (TargetConnection, new PageableContainer<IECInstance> (TargetConnection, all.Count, -1, all), Definition.Name, OperationSequenceHelper.CreateSequence (operation),
                                                                           0, WriteModifiers.None, controller, null);
                result.Aborted = m_abort;
                Raise (ExchangeStep.PostCommit, 95, null);
                Raise (ExchangeStep.ResumeChangeTracking, 100, null);
                }
            finally
                {
                Uninitialize ();
                }
            return result;
            }
        }

    public class PropertyInfo
        {
        public RepositoryPairPolicyAssertionSupport SupportedBy { get; internal set; }
        public RepositoryPairPolicyAssertionSupport UnitsSupportedBy { get; internal set; }
        public bool AreTypesCompatible { get; internal set; }
        public bool AreUnitsCompatible { get { return true; } }
        public string SourceTypeName { get; internal set; }
        public string TargetTypeName { get; internal set; }
        public string SourceUnitName { get { return null; } }
        public string TargetUnitName { get { return null; } }
        }

    public class ClassInfo
        {
        internal PersistenceServicePolicy SourcePolicy;
        internal PersistenceServicePolicy TargetPolicy;

        public string Name { get; internal set; }
        public RepositoryPairPolicyAssertionSupport PresentInRepository { get; internal set; }
        public Dictionary<string, PropertyInfo> Properties { get; private set; } = new Dictionary<string, PropertyInfo> ();
        public int NumberOfCompatibleProperties () { return Properties.Values.Count (p => p.SupportedBy == RepositoryPairPolicyAssertionSupport.BothRepositories && p.AreTypesCompatible); }

        public RepositoryPairPolicyAssertionSupport GetPolicySupport (string policyName)
            {
            return DefinitionAnalyzer.Support (null != SourcePolicy && SourcePolicy[policyName].Supported, null != TargetPolicy && TargetPolicy[policyName].Supported);
            }
        }

    /// <summary>Compares the schemas, classes, properties and policies of a definition's two repositories.</summary>
    public class DefinitionAnalyzer : IDisposable
        {
        private readonly Engine m_engine;

        public DefinitionAnalyzer (Definition definition)
            {
            m_engine = new Engine (definition);
            try
                {
                m_engine.Initialize ();
                }
            catch (ECExchangeException)
                {
                throw;
                }
            catch (Exception e)
                {
                throw new DefinitionAnalyzerException (e.Message);
                }
            }

        internal static RepositoryPairPolicyAssertionSupport Support (bool source, bool target)
            {
            return source ? (target ? RepositoryPairPolicyAssertionSupport.BothRepositories : RepositoryPairPolicyAssertionSupport.OnlySource)
                          : (target ? RepositoryPairPolicyAssertionSupport.OnlyTarget : RepositoryPairPolicyAssertionSupport.None);
            }

        private static IList<IECSchema> Schemas (RepositoryConnection connection) { return PersistenceServiceFactory.GetService ().GetSchemas (connection); }

        public IECSchema GetSourceSchema (string name) { return Schemas (m_engine.SourceConnection).FirstOrDefault (s => s.Name == name); }
        public IECSchema GetTargetSchema (string name) { return Schemas (m_engine.TargetConnection).FirstOrDefault (s => s.Name == name); }

        public string[] GetCommonSchemaNames ()
            {
            return Schemas (m_engine.SourceConnection).Select (s => s.Name).Where (n => null != GetTargetSchema (n)).ToArray ();
            }

        public string[] GetCommonClassNames (string schemaName)
            {
            IECSchema target = GetTargetSchema (schemaName);
            IECSchema source = GetSourceSchema (schemaName);
            if (null == source || null == target)
                return new string[0];
            return source.GetClasses ().Select (c => c.Name).Where (n => null != target[n]).ToArray ();
            }

        /// <summary>The classes of the schema that the query (and its child queries) select.</summary>
        public string[] GetQueryClasses (Query query, string schemaName)
            {
            IExtendedParameters context = ExtendedParameters.Create ();
            QueryDeserializationSchemaContext.SetIn (context, PersistenceServiceFactory.GetService ().GetSchemaContext (m_engine.SourceConnection));
            return new[] { query }.Concat (query.GetChildQueries (true))
                .SelectMany (q => q.GetECQuery (context).Classes)
                .Where (c => null != c.Schema && c.Schema.Name == schemaName).Select (c => c.Name).Distinct ().ToArray ();
            }

        public ClassInfo EstimateClassCompatibility (string schemaName, string className)
            {
            IECSchema sourceSchema = GetSourceSchema (schemaName), targetSchema = GetTargetSchema (schemaName);
            IECClass source = null == sourceSchema ? null : sourceSchema[className];
            IECClass target = null == targetSchema ? null : targetSchema[className];
            PersistenceService service = PersistenceServiceFactory.GetService ();
            ClassInfo info = new ClassInfo
                {
                Name = className,
                PresentInRepository = Support (null != source, null != target),
                SourcePolicy = null == source ? null : service.GetClassPolicy (m_engine.SourceConnection, source, null),
                TargetPolicy = null == target ? null : service.GetClassPolicy (m_engine.TargetConnection, target, null),
                };
            IEnumerable<string> names = (null == source ? new IECProperty[0] : source.Select (p => p))
                .Concat (null == target ? new IECProperty[0] : target.Select (p => p)).Select (p => p.Name).Distinct ();
            foreach (string name in names)
                {
                IECProperty sp = null == source ? null : source[name], tp = null == target ? null : target[name];
                info.Properties[name] = new PropertyInfo
                    {
                    SupportedBy = Support (null != sp, null != tp),
                    UnitsSupportedBy = RepositoryPairPolicyAssertionSupport.None,
                    SourceTypeName = null == sp ? null : sp.Type.ToString (),
                    TargetTypeName = null == tp ? null : tp.Type.ToString (),
                    AreTypesCompatible = null != sp && null != tp && sp.Type.ToString () == tp.Type.ToString (),
                    };
                }
            return info;
            }

        public void Dispose () { m_engine.Uninitialize (); }
        }
    }
