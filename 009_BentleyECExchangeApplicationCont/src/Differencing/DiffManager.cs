/*
 * Coordinates a comparison between a source and a target repository and commits the chosen changes
 * to the target. It owns the two HashedObjectSets, the ObjectSetComparer over them, the image,
 * naming and policy providers, and an instance transformation chain. SetConnections spreads the
 * two connections across these objects. Assigning DataSource rebuilds the sets and the comparer to
 * suit the kind of data source. The commit methods run the transformation chain over the instances
 * first, then pass them to the persistence service with one BatchController per batch, using
 * options from an exchange definition data source when one is set.
 */
using System;
using System.Collections.Generic;

using Bentley.Exceptions;
using Bentley.Collections;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Configuration;
using Bentley.ECSystem.Presentation;

using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Operations;

using Bentley.ECExchange;
using Bentley.ECExchange.Differencing;
using Bentley.ECExchange.Configuration;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Presentation;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class DiffManager : IDisposable
        {
        #region fields

        // repositories used as sources of imaging, policies, etc.
        RepositoryConnection _sourceConnection;
        RepositoryConnection _targetConnection;

        // the datasource
        private ObjectSetComparer   _comparer;
        private DataSource          _dataSource;
        private ImageProvider       _imageProvider;
        private NamingProvider      _namingProvider;
        private IExternValidator    _externValidator;
        private InstanceHasher      _hasher;
        private PolicyProvider      _policyProvider;

        /// <summary>
        /// Both sets start empty; the constructor builds the first comparer over them, and the
        /// DataSource setter may replace both.
        /// </summary>
        private HashedObjectSet     _sourceSet  = new HashedObjectSet ();
        private HashedObjectSet     _targetSet  = new HashedObjectSet ();

        private PresentationExtensions  _presentationExtensions = new PresentationExtensions ();
        private PresentationOptions     _options                = new PresentationOptions ();

        private InstanceTransformationChain _transformationChain = new InstanceTransformationChain ();
        #endregion

        public DiffManager ()
            {
            // The comparer must exist before any DataSource assignment, because the setter builds
            // each new comparer from _comparer.InstanceComparer.
            _comparer           = new ObjectSetComparer (_sourceSet, _targetSet);
            // Each provider receives this manager; PolicyProvider, for one, uses its Comparer to
            // resolve keys into compared pairs.
            _imageProvider      = new ImageProvider (this);
            _namingProvider     = new NamingProvider (this);
            _policyProvider     = new PolicyProvider (this);
            }

        public void SetConnections (RepositoryConnection sourceConnection, RepositoryConnection targetConnection)
            {
            _sourceConnection   = sourceConnection;
            _targetConnection   = targetConnection;

            // Only the default imaging extension is pointed at the target connection; any other
            // imaging extension is left unchanged.
            if (Extensions.Imaging is DefaultImagingExtension)
                (Extensions.Imaging as DefaultImagingExtension).Connection = _targetConnection;

            // Only the sets held right now get the connections here; sets built later by the
            // DataSource setter take _sourceConnection and _targetConnection as stored above.
            _sourceSet.Connection   = sourceConnection;
            _targetSet.Connection   = targetConnection;
            // Changing the policy provider's connection empties its cached policies.
            _policyProvider.Connection = targetConnection;

            _transformationChain.SourceRepositoryConnection = sourceConnection;
            _transformationChain.TargetRepositoryConnection = targetConnection;
            }

        public DataSource DataSource
            {
            get { return _dataSource; }
            set
                {
                // Assigning the data source already held does nothing, so the sets, the comparer
                // and the policy cache stay as they are.
                if (value != _dataSource)
                    {
                    // Make sure any resources are released before we abandon this object in any way
                    if (_dataSource != null)
                        _dataSource.ReleaseResources ();

                    _dataSource = value;
                    // Transformers are removed on every change, and only the exchange-definition
                    // branch below adds standard ones back; an object-set or null data source
                    // therefore commits untransformed instances unless transformers are added
                    // later.
                    _transformationChain.Transformers.Clear ();

                    if (_dataSource != null)
                        _dataSource.DiffManager = this;

                    // An ObjectSets data source supplies its own sets; the comparer is rebuilt
                    // around them and keeps the previous instance comparer.
                    if (_dataSource is DataSource.ObjectSets)
                        {
                        _sourceSet = (_dataSource as DataSource.ObjectSets).SourceSet;
                        _targetSet = (_dataSource as DataSource.ObjectSets).TargetSet;
                        _comparer = new ObjectSetComparer (_sourceSet, _targetSet, _comparer.InstanceComparer);
                        }
                    else if (_dataSource is DataSource.ExchangeDefinition)
                        {
                        // ApplySyncID is passed for both Boolean arguments of each new set.
                        // _hasher is whatever ExternHasher last set, or null if it was never set.
                        bool addSyncId = (_dataSource as DataSource.ExchangeDefinition).Definition.Options.ApplySyncID;
                        _sourceSet   = new HashedObjectSet (_sourceConnection, _hasher, addSyncId, addSyncId);
                        _targetSet   = new HashedObjectSet (_targetConnection, _hasher, addSyncId, addSyncId);
                        _comparer = new ObjectSetComparer (_sourceSet, _targetSet, _comparer.InstanceComparer);

                        _transformationChain.SetupStandardTransformers ((_dataSource as DataSource.ExchangeDefinition).Definition);
                        }
                    else
                        {
                        // Any other data source, including null, keeps the current sets but
                        // empties them and the comparer's cached statuses.
                        _sourceSet.Clear ();
                        _targetSet.Clear ();
                        _comparer.ClearStatusCache ();
                        }

                    // Class policies are looked up again after any data source change.
                    _policyProvider.ClearCache ();
                    }
                }
            }

        public HashedObjectSet SourceSet
            {
            get { return _sourceSet; }
            // Replacing a set here does not rebuild Comparer, which keeps the sets it was built
            // with; only the DataSource setter rebuilds it.
            set { if (value == null) throw new ArgumentNullException ("value"); _sourceSet = value; }
            }

        public HashedObjectSet TargetSet
            {
            get { return _targetSet; }
            set { if (value == null) throw new ArgumentNullException ("value"); _targetSet = value; }
            }

        public PresentationOptions Options
            {
            get { return _options; }
            }

        public ObjectSetComparer Comparer
            {
            get { return _comparer; }
            }

        public RepositoryConnection SourceConnection
            {
            get { return _sourceConnection; }
            }

        public RepositoryConnection TargetConnection
            {
            get { return _targetConnection; }
            }

        public PresentationExtensions Extensions
            {
            get { return _presentationExtensions; }
            }

        public PolicyProvider PolicyProvider
            {
            get { return _policyProvider; }
            }

        public IExternValidator ExternValidator
            {
            get { return _externValidator; }
            set { _externValidator = value; }
            }

        public InstanceTransformationChain TransformationChain
            {
            get { return _transformationChain; }
            }

        public InstanceHasher ExternHasher
            {
            get { return _hasher; }
            // The hasher goes to the current sets at once, and the exchange-definition branch of
            // DataSource also hands it to the sets it builds later.
            set { _hasher = value; _sourceSet.Hasher = _hasher; _targetSet.Hasher = _hasher; }
            }

        public ImageProvider ImageProvider
            {
            get { return _imageProvider; }
            }

        public NamingProvider NamingProvider
            {
            get { return _namingProvider; }
            }

        /// <summary>
        /// Commits a whole change set to the target; each instance result reaches onCommitInstance
        /// with a null operation label.
        /// </summary>
        public void CommitChangeSet (ChangeSet changeSet, string comment, OnCommitInstance onCommitInstance)
            {
            // Checked before anything else runs, so no transformation is applied when there is no
            // target.
            if (TargetConnection == null)
                throw new Exception (LocalizedStrings.CannotCommitToTargetRepositoryBecauseConnectionWasNotProvided);

            // determine batch failure mode
            bool failOnError = false;
            // FailOnError is read only from an exchange definition; with any other data source the
            // batch does not stop on the first error.
            if (DataSource is DataSource.ExchangeDefinition)
                failOnError = (DataSource as DataSource.ExchangeDefinition).Definition.Options.FailOnError;

            // prepare for commit
            if (!_transformationChain.Empty)
                _transformationChain.Apply (changeSet.GetEnumerable (ChangeSetEnumeratorFlags.None));

            // commit
            PersistenceServiceFactory.GetService ().CommitChangeSet (
                TargetConnection,
                changeSet,
                comment,
                this.WriteModifiers,
                null,
                null,
                new BatchController (onCommitInstance, null, failOnError),
                this.CommitExtendedParameters);
            }

        /// <summary>
        /// Commits categorized sequences in a fixed order. New and updated instances go first: as
        /// separate Insert and Update batches when EnforceInsert is set, otherwise as one
        /// InsertOrUpdate batch. Deletions follow, then backing-file removals. Each category gets
        /// its own BatchController, so a cancel requested during one category does not stop the
        /// later ones. A null sequence is skipped.
        /// </summary>
        public void CommitSequences (CommitSequences commitSequences, string comment, OnCommitInstance onCommitInstance)
            {
            if (commitSequences == null)
                throw new ArgumentNullException ("commitSequences");

            if (TargetConnection == null)
                throw new Exception (LocalizedStrings.CannotCommitToTargetRepositoryBecauseConnectionWasNotProvided);

            // determine the page size to be used (if any)
            int pageSize = -1;
            // pageSize stays -1 and failOnError stays false unless the data source is an exchange
            // definition; -1 is passed to PageableContainer as it is.
            bool failOnError = false;
            if (DataSource is DataSource.ExchangeDefinition)
                {
                pageSize = (DataSource as DataSource.ExchangeDefinition).Definition.Options.QueryPageSize;
                failOnError = (DataSource as DataSource.ExchangeDefinition).Definition.Options.FailOnError;
                }

            // commit
            if (DataSource is DataSource.ExchangeDefinition && (DataSource as DataSource.ExchangeDefinition).Definition.Options.EnforceInsert)
                {
                if (commitSequences.New != null)
                    {
                    // The transformation chain runs over the elements of all pages before any is
                    // written, and the using block disposes the container after its batch, even if
                    // the batch throws.
                    using (PageableContainer<IECInstance> instances =
                        new PageableContainer<IECInstance> (TargetConnection, commitSequences.NewCount, pageSize, commitSequences.New))
                        {
                        if (!_transformationChain.Empty)
                            _transformationChain.Apply (instances.ElementsInAllPages);

                        PersistenceServiceFactory.GetService ().ExecuteOperations (
                            TargetConnection,
                            instances,
                            comment,
                            OperationSequenceHelper.CreateSequence (new InsertOperation (false)),
                            0,
                            this.WriteModifiers,
                            new BatchController (onCommitInstance, LocalizedStrings.Insert, failOnError),
                            this.CommitExtendedParameters);
                        }
                    }

                if (commitSequences.Updated != null)
                    {
                    using (PageableContainer<IECInstance> instances =
                        new PageableContainer<IECInstance> (TargetConnection, commitSequences.UpdatedCount, pageSize, commitSequences.Updated))
                        {
                        if (!_transformationChain.Empty)
                            _transformationChain.Apply (instances.ElementsInAllPages);

                        PersistenceServiceFactory.GetService ().ExecuteOperations (
                            TargetConnection,
                            instances,
                            comment,
                            OperationSequenceHelper.CreateSequence (new UpdateOperation (false)),
                            0,
                            this.WriteModifiers,
                            new BatchController (onCommitInstance, LocalizedStrings.Update, failOnError),
                            this.CommitExtendedParameters);
                        }
                    }
                }
            else
                {
                if (commitSequences.NewOrUpdated != null)
                    {
                    using (PageableContainer<IECInstance> instances =
                        new PageableContainer<IECInstance> (TargetConnection, commitSequences.NewOrUpdatedCount, pageSize, commitSequences.NewOrUpdated))
                        {
                        if (!_transformationChain.Empty)
                            _transformationChain.Apply (instances.ElementsInAllPages);

                        PersistenceServiceFactory.GetService ().ExecuteOperations (
                            TargetConnection,
                            instances,
                            comment,
                            OperationSequenceHelper.CreateSequence (new InsertOrUpdateOperation (false)),
                            0,
                            this.WriteModifiers,
                            new BatchController (onCommitInstance, LocalizedStrings.InsertOrUpdate, failOnError),
                            this.CommitExtendedParameters);
                        }
                    }
                }

            // Deletions run whatever the EnforceInsert setting is, after the insert and update
            // batches.
            if (commitSequences.Deleted != null)
                {
                using (PageableContainer<IECInstance> instances =
                    new PageableContainer<IECInstance> (TargetConnection, commitSequences.DeletedCount, pageSize, commitSequences.Deleted))
                    {
                    if (!_transformationChain.Empty)
                        _transformationChain.Apply (instances.ElementsInAllPages);

                    PersistenceServiceFactory.GetService ().ExecuteOperations (
                        TargetConnection,
                        instances,
                        comment,
                        OperationSequenceHelper.CreateSequence (new DeleteOperation (false)),
                        0,
                        this.WriteModifiers,
                        new BatchController (onCommitInstance, LocalizedStrings.Delete, failOnError),
                        this.CommitExtendedParameters);
                    }
                }

            // Backing-file removal uses WriteModifiers.None and no extended parameters, unlike the
            // other batches.
            if (commitSequences.RemovedBackedFiles != null)
                {
                using (PageableContainer<IECInstance> instances =
                    new PageableContainer<IECInstance> (TargetConnection, commitSequences.RemovedBackedFilesCount, pageSize, commitSequences.RemovedBackedFiles))
                    {
                    if (!_transformationChain.Empty)
                        _transformationChain.Apply (instances.ElementsInAllPages);

                    PersistenceServiceFactory.GetService ().ExecuteOperations (
                        TargetConnection,
                        instances,
                        comment,
                        OperationSequenceHelper.CreateSequence (new RemoveBackingFileOperation (false)),
                        0,
                        WriteModifiers.None,
                        new BatchController (onCommitInstance, LocalizedStrings.RemoveBackedFile, failOnError),
                        null);
                    }
                }
            }

        /// <summary>
        /// Releases the current data source's resources and disposes the image provider.
        /// </summary>
        public void Dispose ()
            {
            if (DataSource != null)
                DataSource.ReleaseResources ();

            _imageProvider.Dispose ();
            }

        /// <summary>
        /// Write flags are built only when both connections exist and the data source is an
        /// exchange definition. Example: PassFiles true and PassFolders false gives Files alone,
        /// and both true gives Files | RetainQueryFolders.
        /// </summary>
        private WriteModifiers WriteModifiers
            {
            get
                {
                if ((null != _sourceConnection) && (null != _targetConnection) && (this.DataSource is DataSource.ExchangeDefinition))
                    {
                    WriteModifiers modifiers = WriteModifiers.None;
                    DataSource.ExchangeDefinition definition = (DataSource.ExchangeDefinition) this.DataSource;

                    if (definition.Definition.Options.PassFiles)
                        modifiers = modifiers | WriteModifiers.Files;
                    if (definition.Definition.Options.PassFolders)
                        modifiers = modifiers | WriteModifiers.RetainQueryFolders;

                    return modifiers;
                    }
                else
                    return WriteModifiers.None;
                }
            }

        /// <summary>
        /// Null without a source connection; otherwise a new parameter set is created on each read
        /// and carries the source connection.
        /// </summary>
        private IExtendedParameters CommitExtendedParameters
            {
            get
                {
                if (null == _sourceConnection)
                    return null;

                IExtendedParameters commitExtendedParameters = ExtendedParameters.Create ();

                SourceRepositoryConnectionAccessor.SetIn (commitExtendedParameters, _sourceConnection);

                return commitExtendedParameters;
                }
            }
        }
    }
