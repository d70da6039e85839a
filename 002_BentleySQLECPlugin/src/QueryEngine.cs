/*
 * Runs an ECQuery against a SQL session inside the constructor and holds the results in memory. It
 * loads the matching root instances first, then, level by level, the related instances that the
 * select clause asks for, linking each relationship to the instance it starts from. Rows are read
 * through InstanceReaderManager, converted by the session's instance converter and trimmed by
 * SelectCriteriaManager. Each row is recorded in a HierarchyLevelDescriptor by class and
 * comparable ID, so the next level can find the source instance of every relationship it reads.
 * After construction the object acts only as a list of the loaded roots and serves as its own
 * enumerator, counter and pageable item supplier.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Bentley.EC.Persistence.Query;
using Bentley.EC.SQLAdapter;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// The engine hands itself out as its enumerator, so every caller shares one enumeration
    /// position; Reset moves it back to the first root.
    /// </summary>
    [CLSCompliant(false)]
    public class QueryEngine : IPageableContainerDataSupplier<IECInstance>, IInstanceCounter, IEnumerable<IECInstance>, IEnumerator<IECInstance>
        {
        /// <summary>
        /// Root instances in the order they were read, filled only by the constructor; MaxResults
        /// caps the length unless it is -1.
        /// </summary>
        private readonly List<IECInstance> m_rootInstances = new List<IECInstance>();
        private readonly ECQuery m_ecQuery;
        /// <summary>
        /// Null until the first successful MoveNext; it keeps the last instance after MoveNext
        /// returns false.
        /// </summary>
        private IECInstance m_currentRootInstance;
        /// <summary>
        /// Index of the next root that MoveNext returns, which is also the number of roots returned
        /// so far.
        /// </summary>
        private int m_retrievedInstancesCount;
        /// <summary>
        /// Descriptors of the level being built; entry k pairs with the k-th criteria list passed
        /// to the next call of SelectNextHierarchyLevel.
        /// </summary>
        private List<HierarchyLevelDescriptor> m_currentLevelDescriptors = new List<HierarchyLevelDescriptor>();
        private readonly InstanceReaderManager m_instanceReaderManager;
        private readonly ISQLInstanceConverter m_sqlInstanceConverter;
        /// <summary>
        /// Descriptors of the level just finished, indexed in step with the criteria array given to
        /// SelectNextHierarchyLevel, so that each criteria list finds the instances it relates
        /// from.
        /// </summary>
        private List<HierarchyLevelDescriptor> m_previousLevelDescriptors;
        /// <summary>
        /// Initializes a new instance of the <see cref="QueryEngine"/> class.
        /// </summary>
        /// <param name="query">The query.</param>
        /// <param name="sqlSession">The SQL session.</param>
        public QueryEngine (ECQuery query, SQLSession sqlSession)
            {
            if (null == query)
                {
                throw new ArgumentNullException ("query", LocalizedStrings.QueryEngineExpectsSomeECQueryToProcess);
                }

            if (null == sqlSession)
                {
                throw new ArgumentNullException ("sqlSession", LocalizedStrings.QueryEngineNeedsAnInstanceOfSQLSession);
                }

            m_ecQuery = query;

            // One reader manager is built per engine and reused for root, relationship and
            // related-instance reads.
            m_instanceReaderManager = new InstanceReaderManager (sqlSession, m_ecQuery);
            m_sqlInstanceConverter = sqlSession.InstanceConverter;

            // The root level gets a single descriptor, matching the single criteria list passed to
            // SelectNextHierarchyLevel below.
            HierarchyLevelDescriptor rootLevelDescriptor = new HierarchyLevelDescriptor ();
            m_currentLevelDescriptors.Add (rootLevelDescriptor);

            // Only the first search class is read. The null last argument gives no ID restriction,
            // unlike the ID arrays passed for related reads.
            var rootInstanceReaders = m_instanceReaderManager.GetInstances (m_ecQuery.SearchClasses[0].Class,
                m_ecQuery.SearchClasses[0].IsPolymorphic, m_ecQuery.WhereClause, null);
            foreach (IInstanceReader reader in rootInstanceReaders)
                {
                foreach (SQLInstance sqlInstance in reader)
                    {
                    IECInstance rootInstance = (IECInstance)m_sqlInstanceConverter.FromSQLInstance (sqlInstance);

                    SelectCriteriaManager.ApplySelectClause (rootInstance, m_ecQuery.SelectClause);
                    m_rootInstances.Add (rootInstance);

                    // Recording the root by comparable ID lets
                    // SetRelationshipsFromSourcesToTargets find it again when relationships from
                    // it are read.
                    rootLevelDescriptor.AddInstanceDescriptor (rootInstance, sqlInstance.ComparableID);

                    // With MaxResults 3, adding the third root stops reading, and -1 means no
                    // limit. The break only leaves the inner loop, so the same test repeats after
                    // it to also stop the loop over readers.
                    if (m_rootInstances.Count >= m_ecQuery.MaxResults && -1 != m_ecQuery.MaxResults)
                        {
                        break;
                        }
                    }

                if (m_rootInstances.Count >= m_ecQuery.MaxResults && -1 != m_ecQuery.MaxResults)
                    {
                    break;
                    }
                }

            // The root level becomes the previous level and a new empty list collects the next
            // one; all related loading happens here, during construction.
            m_previousLevelDescriptors = m_currentLevelDescriptors;
            m_currentLevelDescriptors = new List<HierarchyLevelDescriptor> ();
            SelectNextHierarchyLevel (m_ecQuery.SelectClause.SelectedRelatedInstances);
            }

        /// <summary>
        /// Gets the count of instances returned by query.
        /// </summary>
        public int Count
            {
            // Number of loaded roots, independent of the enumeration position.
            get { return m_rootInstances.Count; }
            }

        /// <summary>
        /// Gets the current instance pulled from query.
        /// </summary>
        public IECInstance Current
            {
            get { return m_currentRootInstance; }
            }

        /// <summary>
        /// Resets this instance so that enumeration starts from the beginning.
        /// </summary>
        public void Reset ()
            {
            // Only rewinds the index; Current keeps its last value until the next MoveNext.
            m_retrievedInstancesCount = 0;
            }

        /// <summary>
        /// Advances to the next instance pulled by query, or returns false if no more instances available.
        /// </summary>
        public bool MoveNext ()
            {
            // With two roots, successive calls return true, true, then false.
            if (m_retrievedInstancesCount >= m_rootInstances.Count)
                {
                return false;
                }

            m_currentRootInstance = m_rootInstances[m_retrievedInstancesCount];
            m_retrievedInstancesCount++;
            return true;
            }

        /// <summary>
        /// Handles one hierarchy level per call. Array entry i holds the criteria for instances
        /// recorded in m_previousLevelDescriptors[i]. For each criterion a fresh descriptor gathers
        /// the related instances of every source class. The descriptor is kept only when that
        /// criterion has nested criteria, so kept descriptors and nested lists stay aligned for the
        /// recursive call. Recursion stops once no criterion at this level has nested criteria.
        /// </summary>
        private void SelectNextHierarchyLevel (params List<RelatedInstanceSelectCriteria>[] selectedRelatedInstancesArray)
            {
            var selectedRelatedInstancesArrayOfLists = new List<List<RelatedInstanceSelectCriteria>> ();
            for (int i = 0; i < selectedRelatedInstancesArray.Length; i++)
                {
                var selectedRelatedInstances = selectedRelatedInstancesArray[i];
                var previousLevelDescriptor = m_previousLevelDescriptors[i];

                for (int j = 0; j < selectedRelatedInstances.Count; j++)
                    {
                    var currRelatedInstanceSelectCriteria = selectedRelatedInstances[j];

                    var currentLevelDescriptor = new HierarchyLevelDescriptor();
                    // One relationship read per source class, restricted to the IDs recorded for
                    // that class.
                    foreach (var sourceClass in previousLevelDescriptor.Classes)
                        {
                        var sourceInstanceIDs = previousLevelDescriptor.GetInstanceIDs(sourceClass);
                        this.SelectRelatedInstances(sourceClass, sourceInstanceIDs, currRelatedInstanceSelectCriteria, previousLevelDescriptor,
                            currentLevelDescriptor);
                        }

                    var furtherSelectedRelatedInstances = currRelatedInstanceSelectCriteria.SelectedRelatedInstances;
                    if (null != furtherSelectedRelatedInstances && furtherSelectedRelatedInstances.Count > 0)
                        {
                        selectedRelatedInstancesArrayOfLists.Add(furtherSelectedRelatedInstances);
                        m_currentLevelDescriptors.Add(currentLevelDescriptor);
                        }
                    }
                }

            // Nothing nested remains; related instances of this last level are already attached to
            // their sources.
            if (selectedRelatedInstancesArrayOfLists.Count == 0)
                {
                return;
                }

            m_previousLevelDescriptors = m_currentLevelDescriptors;
            m_currentLevelDescriptors = new List<HierarchyLevelDescriptor>();
            this.SelectNextHierarchyLevel(selectedRelatedInstancesArrayOfLists.ToArray());
            }

        /// <summary>
        /// Reads the relationships from the given source IDs, then the instances at their far end,
        /// and attaches them. The direction picks the far end: Target for Forward, Source
        /// otherwise.
        /// </summary>
        private void SelectRelatedInstances (IECClass sourceClass, object[] sourceInstanceIDs,
            RelatedInstanceSelectCriteria riSelectCriteria, HierarchyLevelDescriptor previousLevelDescriptor,
            HierarchyLevelDescriptor currentLevelDescriptor)
            {
            WhereCriteria relationshipWhereCriteria;
            WhereCriteria relatedInstanceWhereCriteria;
            // Filters come from a RelatedCriterion in the query's where clause that matches this
            // specifier; both stay null when there is none.
            GetWhereCriteria (riSelectCriteria.RelatedClassSpecifier, out relationshipWhereCriteria, out relatedInstanceWhereCriteria);
            var relInstanceReadersPerRelClass = m_instanceReaderManager.GetRelationshipInstances (sourceClass, riSelectCriteria, relationshipWhereCriteria, sourceInstanceIDs);
            bool isForward = ((RelatedClassSpecifier) riSelectCriteria.RelatedClassSpecifier).RelatedDirection ==
                             RelatedInstanceDirection.Forward;

            // Groups relationship rows by relationship class and far-end ID so that targets can be
            // read in batches of IDs.
            var sqlRelationshipContainer = new SQLRelationshipContainer ();

            foreach (var pair in relInstanceReadersPerRelClass)
                {
                var relClass = pair.Key;
                var reader = pair.Value;
                foreach (SQLRelationshipInstance sqlRelInstance in reader)
                    {
                    object targetInstanceID = isForward ? ((SQLRelationshipInstance) sqlRelInstance).Target.ComparableID
                        : ((SQLRelationshipInstance) sqlRelInstance).Source.ComparableID;

                    sqlRelationshipContainer.Add (relClass, targetInstanceID, sqlRelInstance);
                    }
                }

            // With no relationships there are no target reads, and nothing is added to the current
            // descriptor.
            if (sqlRelationshipContainer.IsEmpty)
                {
                return;
                }

            foreach (IECClass targetClass in sqlRelationshipContainer.TargetClasses)
                {
                object[] targetInstanceIDs = sqlRelationshipContainer.GetTargetInstanceIDs (targetClass);
                // A non-polymorphic read restricted to the collected IDs and filtered by the
                // related where criteria; targets that fail the filter are not returned, so their
                // relationships are never attached.
                var targetInstanceReaders = m_instanceReaderManager.GetInstances (targetClass, false, relatedInstanceWhereCriteria, targetInstanceIDs);
                var relationshipsToTarget = sqlRelationshipContainer.GetRelationshipsToTarget (targetClass);
                this.SetRelationshipsFromSourcesToTargets (sourceClass, relationshipsToTarget, targetInstanceReaders, riSelectCriteria, 
                    isForward, previousLevelDescriptor, currentLevelDescriptor);
                }
            }

        /// <summary>
        /// For each target row read, converts the instance and applies the criterion's select
        /// clause. It then converts every relationship row recorded for that row's ID and links it
        /// to the source instance found in the previous level. A target reached from two sources
        /// gets both relationships. A target row with no recorded relationships throws
        /// QueryEngineException.
        /// </summary>
        private void SetRelationshipsFromSourcesToTargets (IECClass sourceClass, 
            Dictionary<object, List<SQLRelationshipInstance>> relationshipInstances,
            List<IInstanceReader> targetInstanceReaders, RelatedInstanceSelectCriteria riSelectCriteria,
            bool isForward, HierarchyLevelDescriptor previousLevelDescriptor, HierarchyLevelDescriptor currentLevelDescriptor)
            {
            // associate related instances with relationships
            foreach (IInstanceReader reader in targetInstanceReaders)
                {
                foreach (SQLInstance sqlInstance in reader)
                    {
                    IECInstance relatedInstance = (IECInstance)m_sqlInstanceConverter.FromSQLInstance(sqlInstance);

                    SelectCriteriaManager.ApplySelectClause (relatedInstance, riSelectCriteria);

                    List<SQLRelationshipInstance> targetRelationshipInstances;
                    if (!relationshipInstances.TryGetValue(sqlInstance.ComparableID, out targetRelationshipInstances))
                        {
                        throw new QueryEngineException(LocalizedStrings.CanTFindRelationshipInstanceForGivenTargetInstance);
                        }

                    foreach (var sqlRelationshipInstance in targetRelationshipInstances)
                        {
                        var relationshipInstance = (IECRelationshipInstance)m_sqlInstanceConverter.FromSQLRelationshipInstance(sqlRelationshipInstance);

                        // The near end is where this walk started: Source for Forward, Target
                        // otherwise.
                        object sourceInstanceID = isForward ? sqlRelationshipInstance.Source.ComparableID : sqlRelationshipInstance.Target.ComparableID;
                        var rootInstance = previousLevelDescriptor.GetInstance(sourceClass, sourceInstanceID);

                        // Set source, target and relationship to each other
                        SetUpReferencesInRootAndRelationship (rootInstance, relationshipInstance, relatedInstance, isForward);                        
                        }

                    // Added once per row read, after all its relationships are linked, so that the
                    // next level can relate from it.
                    currentLevelDescriptor.AddInstanceDescriptor(relatedInstance, sqlInstance.ComparableID);
                    }
                }
            }

        /// <summary>
        /// Scans the top-level where clause for the first RelatedCriterion whose
        /// RelatedClassSpecifier equals the given one by ==; nested WhereCriteria groups are not
        /// searched. Both outputs stay null when the query or its where clause is null, or when
        /// nothing matches.
        /// </summary>
        private void GetWhereCriteria (QueryRelatedClassSpecifier relatedClassSpecifier, 
            out WhereCriteria relationshipWhereCriteria, 
            out WhereCriteria targetClassWhereCriteria)
            {
            relationshipWhereCriteria = null;
            targetClassWhereCriteria = null;

            if ((null == m_ecQuery) || (null == m_ecQuery.WhereClause))
                return;

            for (int currentCriterion = 0; currentCriterion < m_ecQuery.WhereClause.Count; currentCriterion++)
                {
                RelatedCriterion matchingCriterion = m_ecQuery.WhereClause[currentCriterion] as RelatedCriterion;
                if (matchingCriterion != null && matchingCriterion.RelatedClassSpecifier == relatedClassSpecifier)
                    {
                    relationshipWhereCriteria = matchingCriterion.RelationshipWhereCriteria;
                    targetClassWhereCriteria = matchingCriterion.RelatedWhereCriteria;
                    return;
                    }
                }
            }

        /// <summary>
        /// For Forward the root is Source and the child is Target; otherwise the roles are
        /// reversed. The relationship is added only to the root's relationship collection.
        /// </summary>
        private static void SetUpReferencesInRootAndRelationship (IECInstance root, IECRelationshipInstance relationship, IECInstance child, bool isForward)
            {
            if (isForward)
                {
                relationship.Source = root;
                relationship.Target = child;
                }
            else
                {
                relationship.Source = child;
                relationship.Target = root;
                }

            root.GetRelationshipInstances().Add(relationship);
            }

        #region IEnumerator<IECInstance> Members

        ///<summary>
        /// Gets the enumerator.
        ///</summary>
        public IEnumerator<IECInstance> GetEnumerator ()
            {
            // Returns this rather than a new enumerator, so two loops over one engine share a
            // position and Reset is needed to enumerate again.
            return this;
            }

        #endregion

        #region IEnumerator Members
        /// <summary>
        /// Gets the enumerator.
        /// </summary>
        IEnumerator IEnumerable.GetEnumerator()
            {
            return this;
            }

        object IEnumerator.Current
            {
            get { return this.Current; }
            }

        #endregion

        #region IPageableContainerDataSupplier<IECInstance> Members

        /// <summary>
        /// Pages over the same self-enumerator, so the shared position applies here too.
        /// </summary>
        public IEnumerable<IECInstance> Items
            {
            get { return this; }
            }

        #endregion

        #region IDisposable Members

        /// <summary>
        /// Empty; the engine holds only in-memory instances after construction.
        /// </summary>
        public void Dispose ()
            {
            }

        #endregion
        }
    }
