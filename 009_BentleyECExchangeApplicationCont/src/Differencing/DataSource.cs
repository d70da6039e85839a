/*
 * Supplies the two sides of a comparison, source and target instance lists, to a DiffManager in
 * one of several ways: by running one ECQuery against both connections, by running every query of
 * an exchange Definition through an Engine, by wrapping caller-supplied pageable containers, or by
 * holding ready-made object sets. The manager is kept in the DiffManager field, and the renew
 * methods use it: they read its connections, fill its SourceSet or TargetSet, and clear its
 * comparer's status cache. SourceResults and TargetResults expose the containers behind each side
 * so a tree builder can walk them. Types without a query return null there. ReleaseResources
 * disposes only containers the subclass created itself.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECObjects.Instance;
using Bentley.EC.Controls;
using Bentley.ECExchange;
using Bentley.ECExchange.Differencing;
using Bentley.Exceptions;
using Bentley.ECSystem.Repository;

namespace Bentley.ECExchangeApplication.Controls.Differencing
{
    public abstract class DataSource
    {
        /// <summary>
        /// No constructor here sets this field, so it stays null until assigned from outside. Every
        /// Renew method except the no-op ones dereferences it.
        /// </summary>
        internal DiffManager DiffManager;

        /// <summary>
        /// One persistence service is shared by all data sources and fetched once when the type is
        /// first used. Query runs its ECQuery through it.
        /// </summary>
        internal static PersistenceService SPersistence = PersistenceServiceFactory.GetService();
        /// <summary>
        /// Disposes any result containers the subclass built itself. Sources that were handed their
        /// data do nothing here.
        /// </summary>
        internal abstract void ReleaseResources();
        /// <summary>
        /// Reloads the source side. Implementations replace or fill DiffManager.SourceSet and may
        /// clear the comparer's status cache so that statuses are worked out again.
        /// </summary>
        internal abstract void RenewSource();
        internal abstract void RenewTarget();
        /// <summary>
        /// Container holding the current source-side results. It is null when the source has no
        /// underlying query, or when a query-based source has not been renewed yet.
        /// </summary>
        internal abstract PageableContainer<IECInstance> SourceResults
        {
            get;
        }
        internal abstract PageableContainer<IECInstance> TargetResults
        {
            get;
        }

        /// <summary>
        /// Runs the same ECQuery against the source connection and the target connection, so both
        /// sides are selected by identical criteria.
        /// </summary>
        public class Query : DataSource
        {
            private ECQuery _ecQuery;
            private PageableContainer<IECInstance> _sourceResults;
            private PageableContainer<IECInstance> _targetResults;

            public Query(ECQuery query)
            {
                if (query == null)
                {
                    throw new ArgumentNullException("query");
                }
                _ecQuery = query;
            }

            public ECQuery ECQuery
            {
                get
                {

                    return _ecQuery;
                }
            }

            internal override PageableContainer<IECInstance> SourceResults
            {
                get
                {
                    return _sourceResults;
                }
            }

            internal override PageableContainer<IECInstance> TargetResults
            {
                get
                {
                    return _targetResults;
                }
            }

            internal override void ReleaseResources()
            {
                if (_sourceResults != null)
                {
                    _sourceResults.Dispose();
                }
                if (_targetResults != null)
                {
                    _targetResults.Dispose();
                }
            }

            internal override void RenewSource()
            {
                // The previous result container is disposed before the query runs again, so each
                // side holds at most one live container.
                if (_sourceResults != null)
                {
                    _sourceResults.Dispose();
                }
                // The query runs against DiffManager.SourceConnection. The result becomes both the
                // SourceResults container and the content of SourceSet.
                _sourceResults = SPersistence.ExecuteQuery(DiffManager.SourceConnection, ECQuery, -1);
                // Clearing before AddRange makes the set an exact copy of the new results rather
                // than a union with the instances from the last run.
                DiffManager.SourceSet.Clear();
                DiffManager.SourceSet.AddRange(_sourceResults.ElementsInAllPages);
                // Cached statuses were computed against the old set, so they are dropped and
                // worked out again.
                DiffManager.Comparer.ClearStatusCache();
            }

            internal override void RenewTarget()
            {
                if (_targetResults != null)
                {
                    _targetResults.Dispose();
                }
                // Same steps as RenewSource, against the target connection and TargetSet.
                _targetResults = SPersistence.ExecuteQuery(DiffManager.TargetConnection, ECQuery, -1);
                DiffManager.TargetSet.Clear();
                DiffManager.TargetSet.AddRange(_targetResults.ElementsInAllPages);
                DiffManager.Comparer.ClearStatusCache();
            }
        }

        /// <summary>
        /// Builds each side from every query of an exchange Definition. The queries run through an
        /// Engine bound to the source and target connections, and the per-query results are joined
        /// into one container.
        /// </summary>
        public class ExchangeDefinition : DataSource
        {
            private Definition _definition;
            private PageableContainer<IECInstance> _sourceResults;
            private PageableContainer<IECInstance> _targetResults;

            public ExchangeDefinition(Definition definition)
            {
                if (definition == null)
                {
                    throw ThrowingPolicy.Apply(new ArgumentNullException("definition"));
                }
                // A definition with no queries is rejected, and so is one with the
                // TransferOwnership option. Both checks run here, so a bad definition fails at
                // construction rather than at the first renew.
                if (definition.Queries.Count == 0)
                {
                    throw ThrowingPolicy.Apply(new ArgumentException(LocalizedStrings.ProvidedDefinitionHasNoQueriesAtLeastOneShouldBeDefined, "definition"));
                }
                if (definition.Options.TransferOwnership)
                {
                    throw ThrowingPolicy.Apply(new ArgumentException(LocalizedStrings.DefinitionWithSelectedTransferOwnershipOptionIsNotValidForDifferencing, "definition"));
                }
                _definition = definition;
            }

            public Definition Definition
            {
                get
                {

                    return _definition;
                }
            }

            /// <summary>
            /// A fresh Engine is made and initialized for each renew. Both renew methods call
            /// Uninitialize on it in their finally blocks.
            /// </summary>
            private Engine CreateEngine()
            {
                Engine result = new Engine(DiffManager.SourceConnection, DiffManager.TargetConnection, _definition);
                result.Initialize();
                return result;
            }

            internal override PageableContainer<IECInstance> SourceResults
            {
                get
                {
                    return _sourceResults;
                }
            }

            internal override PageableContainer<IECInstance> TargetResults
            {
                get
                {
                    return _targetResults;
                }
            }

            internal override void ReleaseResources()
            {
                if (_sourceResults != null)
                {
                    _sourceResults.Dispose();
                }
                if (_targetResults != null)
                {
                    _targetResults.Dispose();
                }
            }

            internal override void RenewSource()
            {
                if (_sourceResults != null)
                {
                    _sourceResults.Dispose();
                    // Nulling the field after the dispose keeps SourceResults from exposing a
                    // disposed container if the engine or a query throws below.
                    _sourceResults = null;
                }
                var engine = CreateEngine();
                List<PageableContainer<IECInstance>> results = new List<PageableContainer<IECInstance>>(engine.QueryNames.Count);
                try
                {
                    foreach (var qname in engine.QueryNames)
                    {
                        // One container is collected per query name, in the engine's QueryNames
                        // order. The combined container later reads them in this same order.
                        results.Add(engine.QuerySourceRepository(qname, true));
                    }
                }
                catch (Exception)
                {
                    // On failure, the containers already collected are disposed before the
                    // exception is rethrown, since none of them will reach the aggregate.
                    foreach (var container in results)
                    {
                        container.Dispose();
                    }
                    throw;
                }
                finally
                {
                    // This block runs on success and on failure alike. After a failed renew,
                    // SourceSet is left empty, the status cache is cleared and the engine is
                    // uninitialized.
                    DiffManager.SourceSet.Clear();
                    DiffManager.Comparer.ClearStatusCache();
                    engine.Uninitialize();
                }
                // Reached only when every query succeeded.
                _sourceResults = GetOveralResults(results, DiffManager.SourceConnection);
                DiffManager.SourceSet.AddRange(_sourceResults.ElementsInAllPages);
            }

            /// <summary>
            /// Same steps as RenewSource, using the target repository, TargetSet and the target
            /// connection.
            /// </summary>
            internal override void RenewTarget()
            {
                if (_targetResults != null)
                {
                    _targetResults.Dispose();
                    _targetResults = null;
                }
                var engine = CreateEngine();
                List<PageableContainer<IECInstance>> results = new List<PageableContainer<IECInstance>>(engine.QueryNames.Count);
                try
                {
                    foreach (var qname in engine.QueryNames)
                    {
                        results.Add(engine.QueryTargetRepository(qname, true));
                    }
                }
                catch (Exception)
                {
                    foreach (var container in results)
                    {
                        container.Dispose();
                    }
                    throw;
                }
                finally
                {
                    DiffManager.TargetSet.Clear();
                    DiffManager.Comparer.ClearStatusCache();
                    engine.Uninitialize();
                }
                _targetResults = GetOveralResults(results, DiffManager.TargetConnection);
                DiffManager.TargetSet.AddRange(_targetResults.ElementsInAllPages);
            }

            /// <summary>
            /// Joins the per-query containers into one. The total Count is the sum of the parts:
            /// three queries returning 10, 0 and 5 instances give a count of 15. The aggregate
            /// supplier reads the parts one after another in list order, and an empty list gives a
            /// count of 0.
            /// </summary>
            private static PageableContainer<IECInstance> GetOveralResults(List<PageableContainer<IECInstance>> resultsList, RepositoryConnection connection)
            {
                int count = 0;
                foreach (var container in resultsList)
                {
                    count += container.Count;
                }
                return new PageableContainer<IECInstance>(connection, count, -1,
                    new AggregateForwardCursorDataSupplier<IECInstance>(EnumerableAdapter.Create<IPageableContainerDataSupplier<IECInstance>, PageableContainer<IECInstance>>(resultsList)));
            }
        }

        /// <summary>
        /// Holds ready-made source and target sets. With no query and no containers, SourceResults
        /// and TargetResults are null and the renew and release methods do nothing.
        /// HierarchyDiffTreeBuilder rejects this type for that reason.
        /// </summary>
        public class ObjectSets : DataSource
        {
            private HashedObjectSet _sourceSet;
            private HashedObjectSet _targetSet;

            public ObjectSets(HashedObjectSet sourceSet, HashedObjectSet targetSet)
            {
                if (sourceSet == null)
                {
                    throw new ArgumentNullException("sourceSet");
                }
                if (targetSet == null)
                {
                    throw new ArgumentNullException("targetSet");
                }
                _sourceSet = sourceSet;
                _targetSet = targetSet;
            }

            public HashedObjectSet SourceSet
            {
                get
                {

                    return _sourceSet;
                }
            }

            public HashedObjectSet TargetSet
            {
                get
                {

                    return _targetSet;
                }
            }

            internal override PageableContainer<IECInstance> SourceResults
            {
                get { return null; /* no underlying query */}
            }

            internal override PageableContainer<IECInstance> TargetResults
            {
                get { return null; /* no underlying query */}
            }
            internal override void ReleaseResources()
            {
            }

            internal override void RenewSource()
            {
            }

            internal override void RenewTarget()
            {
            }
        }

        public class Navigation : DataSource
        {
            private Hashtable _navigationContext;

            public Navigation(Hashtable navigationContext)
            {
                _navigationContext = navigationContext;
                throw new NotSupportedException(LocalizedStrings.DataSourceBasedOnECOMNavigationIsNotSupportedAtThisTime);
            }

            public Hashtable NavigationContext
            {
                get
                {

                    return _navigationContext;
                }
            }

            internal override PageableContainer<IECInstance> SourceResults
            {
                get { return null; /* no query used */ }
            }

            internal override PageableContainer<IECInstance> TargetResults
            {
                get { return null; /* no query used */ }
            }
            internal override void ReleaseResources()
            {
            }

            internal override void RenewSource()
            {
            }

            internal override void RenewTarget()
            {
            }
        }

        /// <summary>
        /// Wraps two containers supplied by the caller. ReleaseResources leaves them undisposed, so
        /// the caller keeps ownership.
        /// </summary>
        public class PageableContainers : DataSource
        {
            private PageableContainer<IECInstance> _sourceResults;
            private PageableContainer<IECInstance> _targetResults;

            public PageableContainers(PageableContainer<IECInstance> sourceResults, PageableContainer<IECInstance> targetResults)
            {
                if (sourceResults == null)
                {
                    throw new ArgumentNullException("sourceResults");
                }
                if (targetResults == null)
                {
                    throw new ArgumentNullException("targetResults");
                }
                _sourceResults = sourceResults;
                _targetResults = targetResults;
            }

            internal override PageableContainer<IECInstance> SourceResults
            {
                get
                {
                    return _sourceResults;
                }
            }

            internal override PageableContainer<IECInstance> TargetResults
            {
                get
                {
                    return _targetResults;
                }
            }

            internal override void ReleaseResources()
            {
            }

            internal override void RenewSource()
            {
                // The set is filled only when it is empty, so a repeated renew does not add the
                // same instances twice. Unlike the query-based sources, this one does not clear
                // the comparer's status cache.
                if (DiffManager.SourceSet.Count == 0)
                {
                    DiffManager.SourceSet.AddRange(SourceResults.ElementsInAllPages);
                }
            }

            /// <summary>
            /// Same empty-only rule, applied to TargetSet.
            /// </summary>
            internal override void RenewTarget()
            {
                if (DiffManager.TargetSet.Count == 0)
                {
                    DiffManager.TargetSet.AddRange(TargetResults.ElementsInAllPages);
                }
            }
        }
    }
}
