/*
 * Writes insert, update, insert-or-update and delete operations to the database through a SQL
 * persistence provider, and raises change events around each write. CommitChanges walks the plain
 * instances first and then the relationship instances. Before each one it checks for cancellation,
 * hands the instance to ProcessOneInstance, and reports one success or error result to the batch
 * controller. ProcessOneInstance checks that the class is mapped and then dispatches to the
 * insert, update or delete routine. Each of those first asks preview listeners whether the
 * instance takes part in change management, then raises changing and changed events around the
 * provider call.
 */
using System;
using System.Collections.Generic;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;
using Bentley.EC.SchemaMapping;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem.Operations;
using Bentley.EC.SQLAdapter;
using Bentley.Logging;

namespace Bentley.SQLECPlugin
    {
    using System.Globalization;

    /// <summary>
    /// This is the workhorse that commits changes to the database
    /// </summary>
    [CLSCompliant(false)]
    public class CommitEngine
    {
        /// <summary>
        /// Null pre- and post-commit sequences are replaced with empty lists, so those fields are
        /// never null. A null batch controller is allowed; it turns cancellation checks and result
        /// reporting into no-ops.
        /// </summary>
        public CommitEngine(SQLPersistenceProvider sqlPersistenceProvider, string ecPluginID, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController)
        {
            _sqlPersistenceProvider = sqlPersistenceProvider;
            m_ecPluginID = ecPluginID;
            _preCommitSequence = preCommitSequence;
            _postCommitSequence = postCommitSequence;
            if (_preCommitSequence == null)
                {
                _preCommitSequence = new List<ECOperation>();
                }

            if (_postCommitSequence == null)
                {
                _postCommitSequence = new List<ECOperation>();
                }

            _batchExecutionController = batchExecutionController;
            }

        /// <summary>
        /// Reads through to the provider on every access, so it reflects whatever map the provider
        /// holds at that moment.
        /// </summary>
        public ECSchemaMap SchemaMap
            {
            get { return _sqlPersistenceProvider.SchemaMap; }
            }

        /// <summary>
        /// Called before each instance and outside the per-instance try block, so whatever
        /// ThrowIfCanceled throws leaves CommitChanges instead of being recorded as that instance's
        /// error. Instances already processed keep their results.
        /// </summary>
        private void BreakIfCanceled()
            {
            if (null != _batchExecutionController)
                {
                _batchExecutionController.ThrowIfCanceled();
                }
            }

        /// <summary>
        /// Results are reported one at a time as each instance finishes, not collected and sent at
        /// the end.
        /// </summary>
        private void SendResult(ExecutionResult<IECInstance> result)
            {
            if (null != _batchExecutionController)
                {
                _batchExecutionController.RaiseExecutionResultAvailable(result);
                }
            }

        /// <summary>
        /// Every plain instance is processed before any relationship instance. Only the dictionary
        /// values are used; the keys are ignored. Each entry gets exactly one ExecutionResult, and
        /// its operation list holds just the one operation passed in.
        /// </summary>
        public virtual void CommitChanges(ECOperation operation, Dictionary<string, IECInstance> instances, Dictionary<string, IECRelationshipInstance> relationshipInstances, InstanceChangeEventContext eventContext)
            {
            IECInstance currentInstance;

            foreach (KeyValuePair<string, IECInstance> pair in instances)
                {
                BreakIfCanceled();

                currentInstance = pair.Value;

                ExecutionError exception = null;
                // An exception from one instance is wrapped and reported as that instance's
                // result, and the loop goes on to the next instance. Failures in single instances
                // are therefore not thrown to the caller.
                try
                    {
                    ProcessOneInstance(currentInstance, operation, eventContext);
                    }
                catch (Exception ex)
                    {
                    exception = new ExecutionError(0, ex);
                    }

                List<ECOperation> operations = new List<ECOperation>();
                operations.Add(operation);
                ExecutionResult<IECInstance> result;
                if (null == exception)
                    {
                    result = new ExecutionResult<IECInstance>(operations, currentInstance, m_ecPluginID);
                    }
                else
                    {
                    result = new ExecutionResult<IECInstance>(operations, currentInstance, exception, m_ecPluginID);
                    }

                SendResult(result);
                }

            IECRelationshipInstance currentRelInstance;
            // Follows the same pattern as the instance loop. Relationship results are still typed
            // as ExecutionResult of IECInstance, so every result reaches the controller through
            // one event type.
            foreach (KeyValuePair<string, IECRelationshipInstance> pair in relationshipInstances)
                {
                BreakIfCanceled();

                currentRelInstance = pair.Value as IECRelationshipInstance;

                ExecutionError exception = null;
                try
                    {
                    ProcessOneInstance(currentRelInstance, operation, eventContext);
                    }
                catch (Exception ex)
                    {
                    exception = new ExecutionError(0, ex);
                    }

                List<ECOperation> operations = new List<ECOperation>();
                operations.Add(operation);
                ExecutionResult<IECInstance> result;
                if (null == exception)
                    {
                    result = new ExecutionResult<IECInstance>(operations, currentRelInstance, m_ecPluginID);
                    }
                else
                    {
                    result = new ExecutionResult<IECInstance>(operations, currentRelInstance, exception, m_ecPluginID);
                    }

                SendResult(result);
                }
            }

        /// <summary>
        /// Commits one instance to the database according to the given operation.
        /// </summary>
        /// <param name="instance"></param>
        /// <param name="operation"></param>
        /// <param name="eventContext"></param>
        public void ProcessOneInstance(IECInstance instance, ECOperation operation, InstanceChangeEventContext eventContext)
            {
            // The class must resolve to a full name that the schema map contains. Both checks
            // throw before any database access or event, and CommitChanges records the exception
            // as this instance's error.
            String fullName = ECClassMap.ClassFullName (instance.ClassDefinition);

            if ( null == fullName)
                {
                throw new ECObjectsException.ClassHasNoSchema (fullName);
                }

            if (!_sqlPersistenceProvider.SchemaMap.ClassMaps.ContainsMap(fullName))
                {
                throw new SchemaNotSupportedException();
                }

            IECInstance existingInstance;
            // Insert-or-update looks up the stored copy once. If one is found it becomes the base
            // for the update; otherwise the instance is inserted.
            if (operation is InsertOrUpdateOperation)
                {
                existingInstance = _sqlPersistenceProvider.ExistingInstance(instance) as IECInstance;
                if (null != existingInstance)
                    {
                    ProcessOneUpdate(existingInstance, instance, eventContext);
                    }
                else
                    {
                    ProcessOneInsert(instance, eventContext);
                    }
                }
            else if (operation is InsertOperation)
                {
                ProcessOneInsert(instance, eventContext);
                }
            else if (operation is UpdateOperation)
                {
                // An update of an instance that does not exist is skipped without an exception.
                // CommitChanges therefore reports it as a success, even though nothing was written
                // and no event was raised.
                if (_sqlPersistenceProvider.InstanceExists(instance))
                    {
                    existingInstance = _sqlPersistenceProvider.ExistingInstance(instance) as IECInstance;
                    ProcessOneUpdate(existingInstance, instance, eventContext);
                    }
                }
            else if (operation is DeleteOperation)
                {
                ProcessOneDelete(instance, eventContext);
                }
            else
                {
                // Any other operation type is rejected with an OperationNotSupportedException that
                // names the type, and CommitChanges reports it as that instance's error.
                List<ECOperation> operations = new List<ECOperation>();
                operations.Add(operation);

                throw new OperationNotSupportedException(String.Format(CultureInfo.InvariantCulture, LocalizedStrings.Operation0IsNotSupported, operation.GetType().Name), operations, 0);
                }
            }

        /// <summary>
        /// Insert, update and delete share the same event sequence. Preview listeners run first and
        /// may exclude the instance. Unless it is excluded and provided at least one changing or
        /// changed listener exists, changing fires before the write and changed fires after it. For
        /// example, if a preview listener sets ExcludeFromChangeManagementConsideration, the row is
        /// still inserted but no changing or changed event is raised. Insert passes null as the old
        /// value.
        /// </summary>
        private void ProcessOneInsert(IECInstance instance, InstanceChangeEventContext eventContext)
            {
            IECRelationshipInstance relInst = instance as IECRelationshipInstance;

            bool previewListenerSuppressedChangeEventProcessing = false;
            if (eventContext.HaveAtLeastOneChangePreviewListener)
                {
                GetChangeEventProcessingStatusAfterEventPreview(instance, relInst != null, ChangeSetElementState.ToBeInserted, eventContext, out previewListenerSuppressedChangeEventProcessing);
                }

            bool processChangeEvents = !previewListenerSuppressedChangeEventProcessing && (eventContext.HaveAtLeastOneChangingListener || eventContext.HaveAtLeastOneChangedListener);

            if (processChangeEvents && eventContext.HaveAtLeastOneChangingListener)
                {
                if (relInst == null)
                    {
                    eventContext.ChangeEventManager.OnInstanceChanging(null, instance, ChangeSetElementState.ToBeInserted);
                    }
                else
                    {
                    eventContext.ChangeEventManager.OnRelationshipChanging(null, relInst, ChangeSetElementState.ToBeInserted);
                    }
                }

            // If this call throws, the changing event has already been raised and the changed
            // event will not be.
            _sqlPersistenceProvider.InsertInstance(instance);

            if (processChangeEvents && eventContext.HaveAtLeastOneChangedListener)
                {
                if (relInst == null)
                    {
                    eventContext.ChangeEventManager.OnInstanceChanged(instance, null, ChangeSetElementState.ToBeInserted);
                    }
                else
                    {
                    eventContext.ChangeEventManager.OnRelationshipChanged(relInst, ChangeSetElementState.ToBeInserted);
                    }
                }
            }

        /// <summary>
        /// existingInstance is the stored copy that the provider found. instance is the incoming
        /// data, and it is both completed with stored values and written back.
        /// </summary>
        private void ProcessOneUpdate(IECInstance existingInstance, IECInstance instance, InstanceChangeEventContext eventContext)
            {
            IECRelationshipInstance relInst = instance as IECRelationshipInstance;

            bool previewListenerSuppressedChangeEventProcessing = false;
            if (eventContext.HaveAtLeastOneChangePreviewListener)
                {
                GetChangeEventProcessingStatusAfterEventPreview(instance, relInst != null, ChangeSetElementState.ToBeUpdated, eventContext, out previewListenerSuppressedChangeEventProcessing);
                }

            bool processChangeEvents = !previewListenerSuppressedChangeEventProcessing && (eventContext.HaveAtLeastOneChangingListener || eventContext.HaveAtLeastOneChangedListener);

            IECRelationshipInstance existingRelInst = null;
            if (relInst != null)
                {
                if (processChangeEvents)
                    {
                    // The stored relationship is cloned only when events will fire, so that
                    // listeners get their own copy of the old state.
                    existingRelInst = existingInstance.Clone() as IECRelationshipInstance;
                    }
                }

            ECInstanceDifferences.DifferenceList differences = null;
            IList<PropertyValueDifference> pvd = null;
            if (processChangeEvents && eventContext.HaveAtLeastOneChangingListener)
                {
                ChangeSetElementState state = ChangeSetElementState.ToBeUpdated;
                if (relInst == null)
                    {
                    eventContext.ChangeEventManager.OnInstanceChanging(existingInstance, instance, state);
                    }
                else
                    {
                    eventContext.ChangeEventManager.OnRelationshipChanging(existingRelInst, relInst, state);
                    }
                }

            // Differences are computed before MergeInstances, so they compare the stored values
            // with the incoming values as they were sent, before stored values fill any gaps.
            if (processChangeEvents && eventContext.HaveAtLeastOneChangedListener)
                {
                differences = ECInstanceDifferences.GetInstanceDifferences(existingInstance, instance);
                pvd = differences.GetPropertyValueDifferences(existingInstance, instance, null, true);
                }

            // The merge must run before UpdateInstance so that the row written keeps the stored
            // values of properties the incoming instance left out.
            MergeInstances(instance, existingInstance);
            _sqlPersistenceProvider.UpdateInstance(instance);

            if (processChangeEvents && eventContext.HaveAtLeastOneChangedListener)
                {
                if (relInst == null)
                    {
                    eventContext.ChangeEventManager.OnInstanceChanged(instance, pvd, ChangeSetElementState.ToBeUpdated);
                    }
                else
                    {
                    IECRelationshipInstance newRelInst = instance as IECRelationshipInstance;
                    // For relationships, the changed event gets the cloned old relationship and
                    // the new one, and no state argument, unlike the instance branch.
                    eventContext.ChangeEventManager.OnRelationshipChanged(existingRelInst, newRelInst);
                    }
                }
            }

        private void ProcessOneDelete(IECInstance instance, InstanceChangeEventContext eventContext)
            {
            IECRelationshipInstance relInst = instance as IECRelationshipInstance;

            bool previewListenerSuppressedChangeEventProcessing = false;
            if (eventContext.HaveAtLeastOneChangePreviewListener)
                {
                GetChangeEventProcessingStatusAfterEventPreview(instance, relInst != null, ChangeSetElementState.ToBeDeleted, eventContext, out previewListenerSuppressedChangeEventProcessing);
                }

            bool processChangeEvents = !previewListenerSuppressedChangeEventProcessing && (eventContext.HaveAtLeastOneChangingListener || eventContext.HaveAtLeastOneChangedListener);
            // For deletes, the changing event passes the same object as both the old and the new
            // value, because no replacement exists.
            if (processChangeEvents && eventContext.HaveAtLeastOneChangingListener)
                {
                if (relInst != null)
                    {
                    eventContext.ChangeEventManager.OnRelationshipChanging(relInst, relInst, ChangeSetElementState.ToBeDeleted);
                    }
                else
                    {
                    eventContext.ChangeEventManager.OnInstanceChanging(instance, instance, ChangeSetElementState.ToBeDeleted);
                    }
                }

            _sqlPersistenceProvider.DeleteInstance(instance);

            // We no longer need to clone the instance since there will no direct read/write
            // on deleted instance available after deleting it from db. Clone is an expensive
            // operation for qualified relationships as we need to clone the ECRelationshipConstraintClasses.
            if (processChangeEvents && eventContext.HaveAtLeastOneChangedListener)
                {
                if (relInst != null)
                    {
                    eventContext.ChangeEventManager.OnRelationshipChanged(relInst, ChangeSetElementState.ToBeDeleted);
                    }
                else
                    {
                    eventContext.ChangeEventManager.OnInstanceChanged(instance, null, ChangeSetElementState.ToBeDeleted);
                    }
                }
            }

        /// <summary>
        /// Raises the preview event that matches the kind of instance. The out flag reports whether
        /// a listener excluded the instance from change management; when no listener sets it, the
        /// flag stays false.
        /// </summary>
        private static void GetChangeEventProcessingStatusAfterEventPreview(IECInstance instance, bool isRelationshipInstance, ChangeSetElementState changeSetElementState, InstanceChangeEventContext eventContext, out bool previewListenerSuppressedChangeEventProcessing)
            {
            InstanceChangePreviewEventArguments previewArgs;

            if (isRelationshipInstance)
                {
                previewArgs = eventContext.ChangeEventManager.OnRelationshipChangePreview(instance as IECRelationshipInstance, changeSetElementState);
                }
            else
                {
                previewArgs = eventContext.ChangeEventManager.OnInstanceChangePreview(instance, changeSetElementState);
                }

            previewListenerSuppressedChangeEventProcessing = previewArgs.ExcludeFromChangeManagementConsideration;
            }

        /// <summary>
        /// For each non-null stored property value for which the incoming instance has no value
        /// (FindPropertyValue returns null), the stored value is copied in. For example, stored
        /// Name="A" and Code="B" with incoming Name="C" give Name="C" and Code="B". Null stored
        /// values are never copied.
        /// </summary>
        private static void MergeInstances(IECInstance newInstance, IECInstance previousInstance)
            {
            foreach (IECPropertyValue prevValue in previousInstance)
                {
                if (!prevValue.IsNull)
                    {
                    IECPropertyValue newV = newInstance.FindPropertyValue(prevValue.AccessString, false, false, false);

                    if (newV == null)
                        {
                        // The value is copied through its string form, so the transfer depends on
                        // the property converting to and from a string.
                        newInstance[prevValue.AccessString].StringValue = prevValue.StringValue;
                        }
                    }
                }
            }

        private readonly SQLPersistenceProvider _sqlPersistenceProvider;
        private readonly IList<ECOperation> _preCommitSequence;
        private readonly IList<ECOperation> _postCommitSequence;

        private readonly BatchExecutionController<IECInstance> _batchExecutionController;

        private readonly string m_ecPluginID;
        }
    }
