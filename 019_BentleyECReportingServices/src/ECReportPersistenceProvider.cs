using System;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Persistence;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Operations;
using Bentley.EC.Persistence.Query;
using Bentley.ECObjects;
using Bentley.Collections;
using Bentley.EC.Plugin;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// This is the Microsoft Report Server specific <see cref="Bentley.EC.Plugin.PersistenceProvider"/>.
    /// </summary>
    ///
    public class ECReportPersistenceProvider : PersistenceProvider
    {
        /// <summary>
        /// Schema given at construction; ExecuteQuery uses it only to skip search classes whose
        /// name it does not define.
        /// </summary>
        private IECSchema m_ecSchema;

       /// <summary>
        /// Create a new instance of the ECReportPersistenceProvider object.
        /// </summary>
        /// <param name="schema">
        /// The <see cref="Schema"/> the ECReportConnection must know.
        /// </param>
        public ECReportPersistenceProvider(IECSchema schema)
        {
            m_ecSchema = schema;
        }

        /// <summary>
        /// Commit the given <see cref="ChangeSet"/> to the repository connected with the given RepositoryConnetion
        /// </summary>
        /// <param name="connection">The RepositoryConnection that is being used to retrieve this node.</param>
        /// <param name="changeSet">The collection of changes to commit to the repository.</param>
        /// <param name="comments">Comments about the changes being committed.</param>
        /// <param name="writeModifiers">What write modifiers to apply to the commit action.</param>
        /// <param name="preCommitSequence">A list of operations to execute before this commit.</param>
        /// <param name="postCommitSequence">A list of operation to execute after the this commit succeeds.</param>
        /// <param name="batchExecutionController">The <see cref="BatchExecutionController{TInstance}"/> to allow callers control the batching of sets performed.</param>
        /// <param name="extendedParameters">Container of user supplied parameters. 
        /// Suggested arguments are:
        ///	    ProgressReporter, msgWindow, progressCallback, and PersistenceProvider</param>
        public override void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            // A null change set returns before anything is applied, and the report server is not
            // saved or refreshed.
            if (changeSet == null)
                return;

            //Bail out if any of the instances are from other schema -- we only save our instances
            System.Collections.IEnumerator changeSetEnumerator = changeSet.GetEnumerator();
            // This first pass only checks, and nothing changes until every instance has passed.
            // One instance from another schema therefore abandons the whole commit, with no
            // partial update and no save. An empty change set passes through to the save at the
            // end.
            while (changeSetEnumerator.MoveNext())
            {
                IECInstance sourceInstance = (IECInstance)(changeSetEnumerator.Current);
                string ecrSchemaFullName = sourceInstance.ClassDefinition.Schema.FullName;
                // This is a prefix test on the schema full name that ignores case, so any full
                // name beginning with ECREPORT in any casing is accepted.
                if (!ecrSchemaFullName.StartsWith("ECREPORT", StringComparison.OrdinalIgnoreCase))
                    return;
            }

            //Go through the instances and save them or delete them as appropriate
            changeSetEnumerator = changeSet.GetEnumerator();
            while (changeSetEnumerator.MoveNext())
            {
                IECInstance sourceInstance = (IECInstance)(changeSetEnumerator.Current);
                ChangeSetElementState instanceState = changeSet.GetState(sourceInstance);
                switch (instanceState)
                {
                    // A modified instance replaces the stored one with the same InstanceId. If no
                    // stored instance has that ID, the change is dropped rather than added.
                    case ChangeSetElementState.ModifiedPersisted:
                        foreach (IECInstance instance in CurrentRepository)
                        {
                            if (instance.InstanceId == sourceInstance.InstanceId)
                            {
                                // The break right after Remove and Add ends the enumeration before
                                // it can continue over the changed list. The replacement is added,
                                // not put back in the old instance's place.
                                CurrentRepository.Remove(instance);
                                CurrentRepository.Add(sourceInstance);
                                break;
                            }
                        }
                        break;

                    case ChangeSetElementState.New:
                        // New instances are added without looking for an existing InstanceId, so
                        // the same ID can be stored twice.
                        CurrentRepository.Add(sourceInstance);
                        break;

                    // Deleting an InstanceId that is not stored does nothing. Because of the
                    // break, only the first stored instance with that ID is removed.
                    case ChangeSetElementState.DeletedPersisted:
                        foreach (IECInstance instance in CurrentRepository)
                        {
                            if (instance.InstanceId == sourceInstance.InstanceId)
                            {
                                CurrentRepository.Remove(instance);
                                break;
                            }
                        }
                        break;

                    // Unchanged instances need no work, and states not listed here are ignored
                    // too.
                    case ChangeSetElementState.Persisted:
                        break;
                }
            }
            // Saved once after all changes, also when nothing in the change set needed applying.
            ECReportServer.Instance.SaveAndRefreshReportServer();
        }

        /// <summary>
        /// Executes the given query against the given RepositoryConnection.
        /// </summary>
        /// <param name="connection">RepositoryConnection to use when querying.</param>
        /// <param name="query">ECQuery.</param>
        /// <param name="pageSize">The initial (or min) number of instances to retrieve. Use Int32.MaxValue to retrieve them all.</param>
        /// <param name="loadModifiers">Flags indicating how instances should be loaded when running the query.</param>
        /// <param name="extendedParameters">Container of user supplied parameters. Suggested arguments are: progressReporter callback</param>
        /// <returns><see cref="QueryResults"/> with page of instances retrieved for query and containing reference to rest of results.</returns>
        public override QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, Int32 pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
        {
            // Filled per search class with no duplicate check, so an instance matched by two
            // search classes appears twice.
            IList<IECInstance> instanceList = new List<IECInstance>();

            // Go through the report instances and collect those of the searched classes.
            foreach (SearchClass searchClass in query.SearchClasses)
            {
                // Search classes the provider's schema does not define are skipped, so a query
                // naming only such classes returns an empty result.
                if (m_ecSchema.GetClass(searchClass.Class.Name) != null)
                {
                    foreach (IECInstance instance in CurrentRepository)
                    {
                        // An exact class name always matches; derived classes match only for a
                        // polymorphic search class.
                        if ((instance.ClassDefinition.Name == searchClass.Class.Name)
                            ||
                            (searchClass.IsPolymorphic
                                        && instance.ClassDefinition.Is(searchClass.Class)))
                        {
                            // Without a where clause every instance of the class is kept.
                            if (null == query.WhereClause || 0 == query.WhereClause.Count)
                            {
                                instanceList.Add(instance);
                            }
                            else
                            {
                                // Related criteria need their relationships attached to the
                                // instance before IsMatch evaluates it. One call is enough, since
                                // GetRelatedInstances walks the whole where clause itself. The
                                // break keeps it from running once per related criterion.
                                for (int i = 0; i < query.WhereClause.Count; i++)
                                {
                                    WhereCriterion whereCriterion = query.WhereClause[i];
                                    String criterionType = whereCriterion.GetType().ToString();
                                    // The test compares exact type names, so a type derived from
                                    // RelatedCriterion is not recognised here.
                                    if (criterionType == "Bentley.EC.Persistence.Query.RelatedCriterion")//Can't test for isAssignableType, since it is internal, but can test for this class name...
                                    {
                                        GetRelatedInstances(instance, query.WhereClause);
                                        break;
                                    }
                                }
                                // ECReportDataSupplier evaluates the same where clause again on
                                // every instance kept here.
                                if (EvaluationHelper.IsMatch(null, instance, query.WhereClause))
                                {
                                    instanceList.Add(instance);
                                }
                            }
                        }
                    }
                }
            }

            // For each returned instance, retrieve select clause relationships
            // this has to be done in a distinct second foreach so related instances don't themselves get accidentally included in the initial search
            foreach (IECInstance instance in instanceList)
            {
                GetRelatedInstances(instance, query.SelectClause);
            }

            // The supplier's Count, taken after its own filtering, is the total passed to
            // QueryResults; pageSize is only passed on.
            ECReportDataSupplier dataSupplier = new ECReportDataSupplier(instanceList, query);
            return new QueryResults(
                connection,
                dataSupplier.Count,
                pageSize,
                dataSupplier,
                query);
        }

        /// <summary>
        /// Appends the related instances as needed for those defined in the where clause
        /// </summary>
        /// <param name="inst"></param>
        /// <param name="whereClause"></param>
        private static void GetRelatedInstances(IECInstance inst, WhereCriteria whereClause)
        {
            // A null instance adds nothing.
            if (null == inst)
            {
                return;
            }
            // Matching relationships are added to this instance's own relationship collection, not
            // returned.
            IECRelationshipInstanceCollection relatedInstances = inst.GetRelationshipInstances();
            for (int i = 0; i < whereClause.Count; i++)
            {
                WhereCriterion whereCriterion = whereClause[i];
                String criterionType = whereCriterion.GetType().ToString();
                if (criterionType == "Bentley.EC.Persistence.Query.RelatedCriterion")//Can't test for isAssignableType, since it is internal, but can test for this class name...
                {
                    RelatedCriterion relatedCriterion = (RelatedCriterion)whereCriterion;
                    IECRelationshipClass wantedRelationshipClass = relatedCriterion.RelatedClassSpecifier.RelationshipClass;
                    bool isRelationshipPolyMorphic = relatedCriterion.RelatedClassSpecifier.IsRelationshipPolyMorphic;

                    foreach (IECInstance possiblyRelated in CurrentRepository)
                    {
                        // Only entries of the report list that are relationship instances are
                        // candidates; the cast skips the rest.
                        IECRelationshipInstance possibleRelationship = possiblyRelated as IECRelationshipInstance;
                        if (null != possibleRelationship)
                        {
                            // A relationship qualifies when its source is inst itself and its
                            // class is the wanted one, or derives from it for a
                            // polymorphic criterion.
                            if (possibleRelationship.Source.InstanceId == inst.InstanceId)
                            {
                                if (//The rel class name is the same as the queried rel, or it is some other poly rel class
                                    wantedRelationshipClass.Name == possibleRelationship.ClassDefinition.Name ||
                                    (isRelationshipPolyMorphic && possibleRelationship.ClassDefinition.Is(wantedRelationshipClass))
                                    )
                                {
                                    if (!HasRelationship(relatedInstances, possibleRelationship))
                                        relatedInstances.Add(possibleRelationship);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends the related instances as needed for those defined in the select clause
        /// </summary>
        /// <param name="inst"></param>
        /// <param name="selectClause"></param>
        private static void GetRelatedInstances(IECInstance inst, SelectCriteria selectClause)
        {
            IECRelationshipInstanceCollection relatedInstances = inst.GetRelationshipInstances();

            // Each related-instance selection is handled on its own; with none selected, nothing
            // is added.
            for (int i = 0; i < selectClause.SelectedRelatedInstances.Count; i++)
            {
                RelatedInstanceSelectCriteria relatedInstanceSelectCriteria = selectClause.SelectedRelatedInstances[i];

                IECRelationshipClass wantedRelationshipClass = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelationshipClass;
                RelatedInstanceDirection wantedDirection = relatedInstanceSelectCriteria.RelatedClassSpecifier.RelatedDirection;
                bool isRelationshipPolyMorphic = relatedInstanceSelectCriteria.RelatedClassSpecifier.IsRelationshipPolyMorphic;

                foreach (IECInstance possiblyRelated in CurrentRepository)
                {
                    // Instances whose class is a relationship class are cast straight to
                    // IECRelationshipInstance.
                    if (possiblyRelated.ClassDefinition is IECRelationshipClass)
                    {
                        IECRelationshipInstance possibleRelationship = (IECRelationshipInstance)possiblyRelated;
                        if (possibleRelationship.Source.InstanceId == inst.InstanceId || possibleRelationship.Target.InstanceId == inst.InstanceId)
                        {
                            if (//The rel class name is the same as the queried rel, or it is some other poly rel class
                                wantedRelationshipClass.Name == possibleRelationship.ClassDefinition.Name ||
                                (isRelationshipPolyMorphic && possibleRelationship.ClassDefinition.Is(wantedRelationshipClass))
                                )
                            {
                                // A new relationship of the wanted class is built instead of
                                // reusing the stored one, even when the stored one is of a derived
                                // class. It links the owner of this instance's collection with the
                                // other end, which is looked up by InstanceId on the report
                                // server.
                                IECRelationshipInstance relationshipInstance = (IECRelationshipInstance)wantedRelationshipClass.CreateInstance();

                                // Forward needs this instance as the stored source and backward
                                // needs it as the stored target; any other direction adds nothing.
                                if (wantedDirection == RelatedInstanceDirection.Forward && possibleRelationship.Source.InstanceId == inst.InstanceId)
                                {
                                    relationshipInstance.Source = relatedInstances.Owner;
                                    relationshipInstance.Target = ECReportServer.Instance.getInstanceFromId(possibleRelationship.Target.InstanceId);
                                    if (!HasRelationship(relatedInstances, relationshipInstance))
                                        relatedInstances.Add(relationshipInstance);
                                }
                                else if (wantedDirection == RelatedInstanceDirection.Backward && possibleRelationship.Target.InstanceId == inst.InstanceId)
                                {
                                    relationshipInstance.Source = ECReportServer.Instance.getInstanceFromId(possibleRelationship.Source.InstanceId);
                                    relationshipInstance.Target = relatedInstances.Owner;
                                    if (!HasRelationship(relatedInstances, relationshipInstance))
                                        relatedInstances.Add(relationshipInstance);
                                }
                            }
                        }
                    }
                }
            }
        }

        private static bool HasRelationship(IECRelationshipInstanceCollection relationships, IECRelationshipInstance wanted)
        {
            foreach (IECRelationshipInstance existing in relationships)
            {
                if (existing.ClassDefinition.Name == wanted.ClassDefinition.Name
                    && null != existing.Source && null != wanted.Source && existing.Source.InstanceId == wanted.Source.InstanceId
                    && null != existing.Target && null != wanted.Target && existing.Target.InstanceId == wanted.Target.InstanceId)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Gets the names of the schemas contained within this persistence
        /// provider.
        /// </summary>
        /// <param name="connection">RepositoryConnection to use when querying.</param>
        /// <returns>A list of the names of the local schemas contained within this persistence
        /// provider. </returns>
        public override string[] GetLocalSchemaNames(RepositoryConnection connection)
        {
            // Only a connection with the same plugin ID as the server's reports connection has the
            // ECREPORT schema. Any other connection gets null, not an empty array.
            if (ECReportServer.Instance.ReportsConnection.RepositoryIdentifier.ECPluginID == connection.RepositoryIdentifier.ECPluginID)
            {
                return new string[1] { "ECREPORT" };
            }

            return null;
        }

        /// <summary>
        /// Gets the schema that exists on this persistence provider's local machine.
        /// </summary>
        /// <param name="connection">RepositoryConnection to use when querying.</param>
        /// <param name="schemaFullName">Full name of the schema to get.</param>
        /// <returns>The desired schema.</returns>
        public override IECSchema GetSchema(RepositoryConnection connection, string schemaFullName)
        {
            if (ECReportServer.Instance.ReportsConnection.RepositoryIdentifier.ECPluginID == connection.RepositoryIdentifier.ECPluginID)
            {
                IECSchema ecrSchema = ECReportServer.Instance.ReportSchema;
                // Only an exact full-name match returns the report schema; anything else returns
                // null.
                if (ecrSchema.FullName == schemaFullName)
                {
                    return ecrSchema;
                }
            }
            return null;
        }

        /// <summary>
        /// This is a power user method, allowing one to perform arbitary ECOperations on the underlying data repository.
        /// </summary>
        /// <param name="connection">The RepositoryConnection that is being used to retrieve this node.</param>
        /// <param name="query">If you are operating on InstanceKeys that have been retrieved with a query, please specify the query here.</param>
        /// <param name="comments">Comments about the changes being committed.</param>
        /// <param name="operationSequence">The operations to execute</param>
        /// <param name="loadModifiers">How instances should be loaded when executing a query</param>
        /// <param name="writeModifiers">How changes should be saved to the data source.</param>
        /// <param name="batchExecutionController">A <see cref="BatchExecutionController{TInstance}"/> to allow callers control the batching of sets performed.</param>
        /// <param name="extendedParameters">Container of user supplied parameters. Suggested arguments are: progressReporter callback</param>
        public override void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            // This should never be called because it is not associated with a repository, so this method
            // will never get called.  It will be used if this persistence provider is associated with a
            // repository.
        }

        /// <summary>
        /// This is a power user method, allowing one to perform arbitary ECOperations on the underlying data repository.
        /// </summary>
        /// <param name="connection">The RepositoryConnection that is being used to retrieve this node.</param>
        /// <param name="container">The input container.</param>
        /// <param name="comments">Comments about the changes being committed.</param>
        /// <param name="operationSequence">The operations to execute</param>
        /// <param name="loadModifiers">How instances should be loaded when executing a query</param>
        /// <param name="writeModifiers">How changes should be saved to the data source.</param>
        /// <param name="batchExecutionController">A <see cref="BatchExecutionController{TInstance}"/> to allow callers control the batching of sets performed.</param>
        /// <param name="extendedParameters">Container of user supplied parameters. Suggested arguments are: progressReporter callback</param>
        public override void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
        {
            // This should never be called because it is not associated with a repository, so this method
            // will never get called.  It will be used if this persistence provider is associated with a
            // repository.
        }


        /// <summary>
        /// Gets the ECPluginIdentifier for the ECReport.
        /// </summary>
        /// <param name="session">The current session.</param>
        /// <returns>The ECPluginIdentifier for the ECReport.</returns>
        public override ECPluginIdentifier GetECPluginIdentifier(Bentley.ECSystem.Session.ECSession session)
        {
            // Culture is set before PluginDisplayName is read, so the display name comes in the
            // session's UI culture. Without a session it uses the current UI culture.
            if (null == session)
            {
                LocalizedStrings.Culture = System.Globalization.CultureInfo.CurrentUICulture;
            }
            else
            {
                LocalizedStrings.Culture = session.UICulture;
            }
            // ECReportViewProvider returns the same ID string.
            return new ECPluginIdentifier("Bentley.EC.ReportingServices", LocalizedStrings.PluginDisplayName);
        }

        /// <summary>
        /// Gets the current repository, the list of all report instances.
        /// </summary>
        public static IList<IECInstance> CurrentRepository
        {
            get
            {
                // Read on every access, so commits and queries work on the list the report server
                // holds at that moment.
                return ECReportServer.Instance.AllReportInstances;
            }
        }
    }
}
