/*
 * Hosts a repository differencing view. The user connects a source and a target repository, loads
 * or builds a query, and the nested tree shows the differences so that checked instances can be
 * committed to the target. A single DiffManager holds the connections, data source, comparer and
 * validators, and the inner tree control shares it. Public operations first check a stack of
 * running operations and throw while any is active; this control's own steps and the tree's
 * forwarded events push and pop that stack, so hosts see one ProcessStarted and one
 * ProcessFinished per outermost run. Data reloads may run on a background thread, with UI work
 * marshalled back through Invoke.
 */
namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    using System;
    using System.Collections.Generic;
    using System.Windows.Forms;
    using System.Threading;
    using System.Xml;
    using Bentley.ECSystem.Repository;
    using Bentley.EC.Persistence.Query;
    using Bentley.ECExchange;
    using Bentley.ECExchange.Differencing;
    using Bentley.ECObjects.Instance;
    using Bentley.ECSystem.Session;
    using Bentley.ECSystem;
    using System.IO;
    using Bentley.EC.Persistence;
    using Bentley.EC.Controls;
    using Bentley.Collections;
    using Bentley.Serialization;
    using Bentley.Exceptions;
    using Bentley.ECExchangeApplication.Utilities;

    public partial class DiffControl : UserControl
        {
        #region Member variables

        /// <summary>
        /// Session handed to the repository-opening dialog in Connect; the setter refuses to change
        /// it while a process runs.
        /// </summary>
        private ECSession _session;
        /// <summary>
        /// Created with the control and handed to the inner control in the constructor, so both
        /// work on the same connections, data source and comparer; it is disposed in Dispose.
        /// </summary>
        private DiffManager _manager = new DiffManager();
        /// <summary>
        /// Designer sizes captured in the constructor; ShowInfoPanel and ShowButtons restore them
        /// after collapsing the panels to zero.
        /// </summary>
        private int infoPanelHeight;
        private int panelButtonsWidth;
        /// <summary>
        /// Holds one entry per operation currently running, nested ones included; its count alone
        /// drives IsProcessInProgress and the started/finished events. MAX_OPS is only the initial
        /// capacity, so the stack grows past ten entries if needed.
        /// </summary>
        private Stack<object> _operationsStack = new Stack<object>(MAX_OPS);
        private const int MAX_OPS = 10;
        /// <summary>
        /// Thread started by RenewAll for asynchronous loading; it runs ThreadProc.
        /// </summary>
        private Thread _backgroungThread = null;
        public event EventHandler HasCheckedNodesChanged;
        /// <summary>
        /// ProcessStarted is raised only when the operations stack goes from empty to one entry,
        /// and ProcessFinished only when it returns to empty, so nested steps do not repeat them;
        /// ProcessInProgress is raised for each progress report while a handler is attached.
        /// </summary>
        public event EventHandler ProcessStarted;
        public event EventHandler<ProgressEventArgs> ProcessInProgress;
        public event EventHandler ProcessFinished;

        #endregion


        #region Construction/destruction

        public DiffControl()
            {
            // Must run first, because it creates every designer field used below.
            this.InitializeComponent();
            this.innerDiffControl.DiffManager = _manager;
            // The sizes are recorded before any property can collapse the panels, so they are the
            // designer sizes.
            this.infoPanelHeight = this.infoPanel.Height;
            this.panelButtonsWidth = this.panelButtons.Width;
            // Tree operations feed the same operations stack as this control, so they also block
            // the public methods and count toward the host's started/finished events.
            this.innerDiffControl.DiffTree.HasCheckedNodesChanged += DiffTree_HasCheckedNodesChanged;
            this.innerDiffControl.DiffTree.ProcessStarted += DiffTree_ProcessStarted;
            this.innerDiffControl.DiffTree.ProcessFinished += DiffTree_ProcessFinished;
            this.innerDiffControl.DiffTree.ProcessInProgress += DiffTree_ProcessInProgress;
            // With no connections yet, this leaves only Connect among the connection buttons
            // enabled.
            this.UpdateButtonsState();
            }

        protected override void Dispose(bool disposing)
            {
            // The manager is disposed and detached from the inner control whatever the value of
            // disposing; only the designer components depend on that flag.
            if (_manager != null)
                _manager.Dispose();

            this.innerDiffControl.DiffManager = null;

            if (disposing && (components != null))
                components.Dispose();

            base.Dispose(disposing);
            }

        #endregion


        #region Public Properties

        public bool ShowInfoPanel
            {
            // A zero height stands for hidden; any positive height counts as shown.
            get { return this.infoPanel.Height > 0; }
            set
                {
                // The height changes only on a real switch, so setting true on a visible panel
                // leaves its current height alone.
                if (value != this.ShowInfoPanel)
                    this.infoPanel.Height = value ? this.infoPanelHeight : 0;
                }
            }

        public bool ShowButtons
            {
            get { return this.panelButtons.Width > 0; }
            set
                {
                if (value != this.ShowButtons)
                    this.panelButtons.Width = value ? this.panelButtonsWidth : 0;
                }
            }

        public bool IsReadOnly
            {
            // Read-only is represented by the tree's check boxes being disabled, since without
            // check boxes nothing can be selected for commit.
            get { return !this.innerDiffControl.DiffTree.EnableCheckBoxes; }

            set
                {
                this.CheckIfProcessIsInProgress();
                if (this.IsReadOnly != value)
                    {
                    // Also hides the Commit button, and UpdateButtonsState requires an editable
                    // tree before enabling it.
                    this.innerDiffControl.DiffTree.EnableCheckBoxes = !value;
                    this.buttonCommit.Visible = !value;
                    this.UpdateButtonsState();
                    }
                }
            }

        public DiffNavigationMode NavigationMode
            {
            get { return this.innerDiffControl.DiffTree.Mode; }
            set
                {
                this.CheckIfProcessIsInProgress();
                // Forwarded straight to the tree; refused while a process runs.
                this.innerDiffControl.DiffTree.Mode = value;
                }
            }

        public ECSession Session
            {
            get { return _session; }

            set 
                {
                this.CheckIfProcessIsInProgress();
                _session = value; 
                }
            }

        /// <summary>
        /// Both connection properties read through to the manager; they are null until a connection
        /// is made and after Disconnect.
        /// </summary>
        public RepositoryConnection SourceConnection
            {
            get { return _manager.SourceConnection; }
            }

        public RepositoryConnection TargetConnection
            {
            get { return _manager.TargetConnection; }
            }

        /// <summary>
        /// Get or set a text which labels source connection.
        /// </summary>
        public String SourceLabel
            {
            get { return this.tbSource.Text; }
            set { this.tbSource.Text = value; }
            }

        /// <summary>
        /// Get or set a text which labels target connection.
        /// </summary>
        public String TargetLabel
            {
            get { return this.tbTarget.Text; }
            set { this.tbTarget.Text = value; }
            }

        /// <summary>
        /// Replaces the manager's connections, then brings the button states and the two read-only
        /// labels in line with them.
        /// </summary>
        public void SetConnections(RepositoryConnection sourceConnection, RepositoryConnection targetConnection)
            {
            this.CheckIfProcessIsInProgress();
            _manager.SetConnections(sourceConnection, targetConnection);
            this.UpdateButtonsState();
            this.SetSourceTargetLabels();
            }

        public DataSource DataSource
            {
            get { return _manager.DataSource; }

            set 
                {
                this.CheckIfProcessIsInProgress();
                // An existing data source is dropped and the tree refreshed first, so the view is
                // emptied before the new source is attached.
                if (_manager.DataSource != null)
                    {
                    _manager.DataSource = null;
                    this.RenewViewInner();
                    }

                _manager.DataSource = value;

                // Copies the definition's file and folder options into the check boxes. Each
                // assignment that changes a check state fires that box's CheckedChanged handler,
                // which writes Enabled && Checked back into the definition, so an option whose box
                // is disabled ends up false in the definition.
                if (this.DataSource is DataSource.ExchangeDefinition)
                    {
                    this.LoadFiles = ((DataSource.ExchangeDefinition)this.DataSource).Definition.Options.PassFiles;
                    this.LoadFolders = ((DataSource.ExchangeDefinition)this.DataSource).Definition.Options.PassFolders;
                    }
                else
                    {
                    // Any other data source, including null, clears both check boxes.
                    this.LoadFiles = false;
                    this.LoadFolders = false;
                    }
                }
            }

        public PresentationExtensions Extensions
            {
            get { return _manager.Extensions; }
            }

        public PresentationOptions Options
            {
            get { return _manager.Options; }
            }

        public IExternValidator ExternValidator
            {
            get { return _manager.ExternValidator; }
            set { _manager.ExternValidator = value; }
            }

        public InstanceHasher ExternHasher
            {
            get { return _manager.ExternHasher; }
            set { _manager.ExternHasher = value; }
            }

        /// <summary>
        /// Replaces the instance comparer inside the manager's Comparer, which every
        /// CommitAssistant here is built on.
        /// </summary>
        public InstanceComparer InstanceComparer
            {
            get { return _manager.Comparer.InstanceComparer; }
            set { _manager.Comparer.InstanceComparer = value; }
            }

        public List<IInstanceTransformer> Transformers
            {
            // Returns the chain's live list, so callers can edit it in place.
            get { return _manager.TransformationChain.Transformers; }

            set
                {
                // Copies the given transformers into the existing list instead of replacing the
                // list; a null value makes the foreach throw after the list has already been
                // cleared.
                _manager.TransformationChain.Transformers.Clear();
                foreach(IInstanceTransformer transformer in value)
                    _manager.TransformationChain.Transformers.Add(transformer);
                }
            }

        public bool HasCheckedNodes
            {
            get { return this.innerDiffControl.DiffTree.HasCheckedNodes; }
            }

        public bool SupportsFiles
            {
            get
                {
                // True only when both connections exist and both policies report file backing as
                // supported; the equality test together with the source test amounts to both being
                // true. For example, source true and target false gives false.
                PersistenceServicePolicy sourcePolicy = this.SourcePolicy;
                PersistenceServicePolicy targetPolicy = this.TargetPolicy;
                return sourcePolicy != null && targetPolicy != null
                    && sourcePolicy.FileBackable.Supported == targetPolicy.FileBackable.Supported
                    && sourcePolicy.FileBackable.Supported;
                }
            }

        public bool SupportsFolders
            {
            get
                {
                // Same rule as SupportsFiles, applied to folder backing.
                PersistenceServicePolicy sourcePolicy = this.SourcePolicy;
                PersistenceServicePolicy targetPolicy = this.TargetPolicy;
                return sourcePolicy != null && targetPolicy != null
                    && sourcePolicy.FolderBackable.Supported == targetPolicy.FolderBackable.Supported
                    && sourcePolicy.FolderBackable.Supported;
                }
            }

        /// <summary>
        /// Returns True whether some asyncroniouse process is in progress.
        /// </summary>
        public bool IsProcessInProgress
            {
            // True while any started operation, including a background RenewAll, has not yet
            // finished.
            get { return this._operationsStack.Count > 0; }
            }

        #endregion


        #region Private Properties

        private bool LoadFolders
            {
            // A checked but disabled box counts as off, so an option is only passed when both
            // repositories support it.
            get { return this.checkBoxLoadFolders.Enabled && this.checkBoxLoadFolders.Checked; }
            set { this.checkBoxLoadFolders.Checked = value; }
            }

        private bool LoadFiles
            {
            get { return this.checkBoxLoadFiles.Enabled && this.checkBoxLoadFiles.Checked; }
            set { this.checkBoxLoadFiles.Checked = value; }
            }

        private PersistenceServicePolicy SourcePolicy
            {
            get
                {
                // Without a connection there is no policy; the persistence service is asked again
                // on every read.
                if (this.SourceConnection == null)
                    return null;

                return (PersistenceServiceFactory.GetService())
                    .GetRepositoryConnectionPolicy(this.SourceConnection, null);
                }
            }

        private PersistenceServicePolicy TargetPolicy
            {
            get
                {
                if (this.TargetConnection == null)
                    return null;

                return (PersistenceServiceFactory.GetService())
                    .GetRepositoryConnectionPolicy(this.TargetConnection, null);
                }
            }

        #endregion


        #region Public Methods

        /// <summary>
        /// Opens setting dialog for source and target repositories connections.
        /// </summary>
        public void Connect()
            {
            this.CheckIfProcessIsInProgress();
            using (OpenRepositoriesForm form = new OpenRepositoriesForm())
                {
                form.Session = this.Session;
                // On cancel nothing changes; the dialog's connections are adopted only on OK.
                if (DialogResult.OK == form.ShowDialog())
                    {
                    _manager.SetConnections(form.SourceConnection, form.TargetConnection);
                    this.SetSourceTargetLabels();
                    this.UpdateButtonsState();

                    // Moves focus to the Query button, the next step after connecting.
                    this.buttonQuery.Select();
                    }
                }
            }

        /// <summary>
        /// Disconnect from source and target repositories.
        /// </summary>
        public void Disconnect()
            {
            // Each existing connection is closed through the repository connection service before
            // the references are dropped.
            this.CheckIfProcessIsInProgress();
            // Close connections
            if (this.SourceConnection != null)
                RepositoryConnectionServiceFactory.GetService().Close(this.SourceConnection, null);
            if (this.TargetConnection != null)
                RepositoryConnectionServiceFactory.GetService().Close(this.TargetConnection, null);

            // Reset member variables
            this.SetConnections(null, null);
            // Clearing the data source also empties the tree, because the setter refreshes the
            // view when an old source was present.
            this.DataSource = null;

            // Labels and buttons are refreshed again after DataSource is cleared, so the Refresh
            // button reflects the missing data source.
            this.SetSourceTargetLabels();
            this.UpdateButtonsState();

            this.buttonConnect.Select();
            }

        /// <summary>
        /// Shows the dialog for selecting and loading *.ecquery.xml file and generates a tree from the data.
        /// </summary>
        public void LoadQuery()
            {
            // Throws if a process is running or if either connection is missing, before any dialog
            // opens.
            this.CheckIfProcessIsInProgress();
            this.CheckConnections();
            using (System.Windows.Forms.OpenFileDialog dialog = new System.Windows.Forms.OpenFileDialog())
                {
                dialog.Multiselect = false;
                dialog.Filter = "(*.ecquery.xml)|*.ecquery.xml|(*.*)|*.*";

                if (DialogResult.OK == dialog.ShowDialog(this))
                    {
                    // The file is opened read-only with shared read, so a file that another reader
                    // has open can still be loaded.
                    using (FileStream stream = new FileStream(dialog.FileName, FileMode.Open, FileAccess.Read, FileShare.Read))
                        {
                        RepositoryConnection connection = _manager.SourceConnection;
                        if (null == connection)
                            return;

                        // The deserializer receives the source repository's schema context through
                        // the extended parameters, so the query in the file is read against the
                        // source schemas.
                        IExtendedParameters parameters = ExtendedParameters.Create();
                        NamedValueAccessor<QueryDeserializationSchemaContext, object>
                            .SetIn((IAddAndSetNamedValues<object>)parameters, PersistenceServiceFactory.GetService().GetSchemaContext(connection));

                        stream.Position = 0;
                        XmlTextReader reader = new XmlTextReader(stream);
                        // A null resolver keeps the reader from fetching external resources that
                        // the file references.
                        reader.XmlResolver = null;

                        // A file that deserializes to something other than an ECQuery yields null
                        // and is ignored, leaving the current data source in place.
                        ECQuery query = DynamicXmlSerializer.Deserialize(reader, parameters) as ECQuery;
                        this.UpdateButtonsState();
                        if (null != query)
                            this.SetQuery(query);
                        }
                    }
                }
            }

        /// <summary>
        /// Builds query manually.
        /// </summary>
        public void BuildQuery()
            {
            this.CheckIfProcessIsInProgress();
            this.CheckConnections();
            // The query editor works against the source connection; only OK applies the result.
            using (QueryForm form = new QueryForm(_manager.SourceConnection))
                {
                form.StartPosition = FormStartPosition.CenterParent;

                if (DialogResult.OK == form.ShowDialog())
                    this.SetQuery(form.Query);
                }
            }

        /// <summary>
        /// Reads data from source and target connections and reloads tree.
        /// </summary>
        public void RenewAll()
            {
            this.CheckIfProcessIsInProgress();
            // With no data source nothing happens and no process is started.
            if (this.DataSource != null)
                {
                // On both paths, the finally block in ThreadProc pops this entry, so the process
                // lasts until the data is loaded and the tree is refreshed.
                this.RaiseProcessStarted();

                // Only exchange-definition and query sources load on a thread, and only when
                // threading is enabled; other sources, or threading turned off, load on the
                // calling thread.
                if (Bentley.ECExchangeApplication.Controls.Utility.UseThreading && (this.DataSource is DataSource.ExchangeDefinition || this.DataSource is DataSource.Query))
                    {
                    // Asyncroniouse load data
                    _backgroungThread = new Thread(this.ThreadProc);
                    // Start returns at once; IsProcessInProgress stays true until ThreadProc
                    // finishes, so other operations throw in the meantime.
                    _backgroungThread.Priority = ThreadPriority.Normal;
                    _backgroungThread.Start();
                    }
                else
                    {
                    // Syncroniouse load data
                    using (new WaitCursor())
                        {
                        // Runs on the UI thread, where Control.Invoke inside ThreadProc executes
                        // its delegate directly.
                        this.ThreadProc();
                        }
                    }
                }
            }

        /// <summary>
        /// Reads data from target connection and reloads tree.
        /// </summary>
        public void RenewTarget()
            {
            this.CheckIfProcessIsInProgress();
            // RenewViewInner pushes a nested entry, so the host sees a single started/finished
            // pair for the whole reload.
            this.RaiseProcessStarted();
            try
                {
                using (new WaitCursor())
                    {
                    // Without a data source only the view is refreshed.
                    if(this.DataSource != null)
                        {
                        this.RaiseProcessInProgress(LocalizedStrings.RetrievingTargetData, 10);
                        this.DataSource.RenewTarget();
                        this.RaiseProcessInProgress(LocalizedStrings.RetrievingTargetData, 100);
                        }

                    this.RenewViewInner();
                    }
                }
            finally
                {
                this.RaiseProcessFinished();
                }
            }

        /// <summary>
        /// Reloads tree from loaded data.
        /// </summary>
        public void RenewView()
            {
            this.CheckIfProcessIsInProgress();
            this.RenewViewInner();
            }

        /// <summary>
        /// Resolves difference between source and target connections for selected instances.
        /// </summary>
        public void Commit()
            {
            this.CheckIfProcessIsInProgress();
            // With nothing checked the method returns before the connections are even checked.
            if (!this.innerDiffControl.DiffTree.HasCheckedNodes)
                return;

            this.CheckConnections();

            // An empty list here means the user cancelled a validation dialog or nothing remained
            // selected.
            List<ECKey> checkedKeys = this.GetCheckedKeys(true);
            if (checkedKeys.Count > 0)
                this.DoCommit(checkedKeys);
            }

        /// <summary>
        /// Returns a ChangeSet for synchronization using selected instances.
        /// </summary>
        /// <param name="validate">Indicates whether instances will be validated</param>
        public ChangeSet GetChangeSet(bool validate)
            {
            this.CheckIfProcessIsInProgress();
            // When nothing is checked, an empty key list is used, which skips the validation
            // dialogs in GetCheckedKeys. Each call builds a fresh CommitAssistant on the manager's
            // comparer.
            if (this.innerDiffControl.DiffTree.HasCheckedNodes)
                return (new CommitAssistant(_manager.Comparer)).GetChangeSet(this.GetCheckedKeys(validate));
            else
                return (new CommitAssistant(_manager.Comparer)).GetChangeSet(new List<ECKey>());
            }

        /// <summary>
        /// Returns a CommitSequences for synchronization using selected instances.
        /// </summary>
        /// <param name="validate">Indicates whether instances will be validated</param>
        public CommitSequences GetCommitSequenses(bool validate)
            {
            this.CheckIfProcessIsInProgress();
            // Same pattern as GetChangeSet, producing commit sequences instead.
            if (this.innerDiffControl.DiffTree.HasCheckedNodes)
                return (new CommitAssistant(_manager.Comparer)).GetCommitSequences(this.GetCheckedKeys(validate));
            else
                return (new CommitAssistant(_manager.Comparer)).GetCommitSequences(new List<ECKey>());
            }

        /// <summary>
        /// Returns a ChangeSet for synchronization using selected instances.
        /// Validation check is requested.
        /// </summary>
        public ChangeSet GetChangeSet()
            {
            return this.GetChangeSet(true);
            }

        /// <summary>
        /// Returns a CommitSequences for synchronization using selected instances.
        /// Validation check is requested.
        /// </summary>
        public CommitSequences GetCommitSequenses()
            {
            return this.GetCommitSequenses(true);
            }

        #endregion


        #region Private Methods

        /// <summary>
        /// Rebuilds the tree from data already loaded, then the details pane and the buttons,
        /// inside a stack entry and a wait cursor; the finally block keeps the stack balanced if
        /// the refresh throws.
        /// </summary>
        private void RenewViewInner()
            {
            this.RaiseProcessStarted();
            try
                {
                using (new WaitCursor())
                    {
                    this.innerDiffControl.DiffTree.RefreshTree();
                    this.innerDiffControl.UpdateDetails();
                    this.UpdateButtonsState();
                    }
                }
            finally
                {
                this.RaiseProcessFinished();
                }
            }

        private void SetQuery(ECQuery query)
            {
            // Needs both connections because CreateDefinition reads them; LoadQuery and BuildQuery
            // call CheckConnections before reaching here.
            Definition definition = this.CreateDefinition();
            // The query is wrapped in a new definition under the name "query", so it becomes an
            // exchange-definition data source with the current file and folder options.
            definition.Queries.Add(new Bentley.ECExchange.Query("query", "", query));
            // Replacing the data source empties the tree before the reload.
            this.DataSource = new DataSource.ExchangeDefinition(definition);
            // Reload tree
            this.RenewAll();
            // RenewAll may still be loading on a thread at this point; the buttons are updated now
            // so Refresh reflects the new data source.
            this.UpdateButtonsState();    
            }

        private Definition CreateDefinition()
            {
            Definition result = new Definition();

            // Uses the effective options, so a box counts only when it is both checked and
            // enabled.
            result.Options.PassFiles = this.LoadFiles;
            result.Options.PassFolders = this.LoadFolders;
            // Both connections are dereferenced here, so a null connection throws.
            result.Source.RepositoryIdentifier = SourceConnection.RepositoryIdentifier;
            result.Source.ConnectionInfo = SourceConnection.ConnectionInfo;

            result.Target.RepositoryIdentifier = TargetConnection.RepositoryIdentifier;
            result.Target.ConnectionInfo = TargetConnection.ConnectionInfo;

            return result;
            }

        private List<ECKey> GetCheckedKeys(bool validate)
            {
            // Without validation the tree's checked keys are returned directly, with no dialogs.
            if (!validate)
                return this.innerDiffControl.DiffTree.GetCheckedECKeys();

            // Validation runs in up to three stages: hanging relationships, relationship strength,
            // then the optional external validator. Each stage can replace the key list, and
            // cancelling any error form returns an empty list, which Commit treats as nothing to
            // commit.
            CommitAssistant commitAssistant = new CommitAssistant(_manager.Comparer);
            HangingRelationshipsValidationResults hangingRelationshipsValidationResults;
            List<ECKey> checkedKeys;

            using (new WaitCursor())
                {
                this.RaiseProcessStarted();
                try
                    {
                    // Progress goes 0, 30 and 90 within this first stage.
                    this.RaiseProcessInProgress(LocalizedStrings.Validating, 0);
                    checkedKeys = this.innerDiffControl.DiffTree.GetCheckedECKeys();
                    this.RaiseProcessInProgress(LocalizedStrings.Validating, 30);
                    hangingRelationshipsValidationResults = commitAssistant.ValidateHangingRelationships(checkedKeys);
                    this.RaiseProcessInProgress(LocalizedStrings.Validating, 90);
                    }
                finally
                    {
                    this.RaiseProcessFinished();
                    }
                }

            if (hangingRelationshipsValidationResults.HasErrors)
                {
                using (HangingRelationshipsErrorResolutionForm form = new HangingRelationshipsErrorResolutionForm())
                    {
                    form.DiffManager = _manager;
                    form.ValidationResults = hangingRelationshipsValidationResults;
                    if (DialogResult.OK == form.ShowDialog())
                        {
                        // IgnoreErrors takes every key the validation saw, DeselectRelationships
                        // drops the hanging relationship keys, and any other resolution keeps the
                        // selection unchanged.
                        if (HangingRelationshipErrorResolution.IgnoreErrors == form.HangingRelationshipErrorResolution)
                            checkedKeys = hangingRelationshipsValidationResults.GetAllKeys();
                        else if (HangingRelationshipErrorResolution.DeselectRelationships == form.HangingRelationshipErrorResolution)
                            checkedKeys = hangingRelationshipsValidationResults.GetWithoutHangingRelationshipKeys();
                        // Otherwise, keep checkedKeys as they are.
                        }
                    else
                        {
                        // Cancel.
                        return new List<ECKey>();
                        }
                    }
                }

            // The second stage checks the keys as left by the first, so a choice made in the
            // hanging-relationships form feeds into it.
            RelationshipStrengthValidationResults relationshipStrengthValidationResults;

            using (new WaitCursor())
                {
                this.RaiseProcessStarted();
                this.RaiseProcessInProgress(LocalizedStrings.Validating, 10);
                relationshipStrengthValidationResults = commitAssistant.ValidateRelationshipStrength(checkedKeys);
                this.RaiseProcessInProgress(LocalizedStrings.Validating, 90);
                this.RaiseProcessFinished();
                }

            if (relationshipStrengthValidationResults.HasErrors)
                {
                using (RelationshipStrengthErrorResolutionForm form = new RelationshipStrengthErrorResolutionForm())
                    {
                    form.DiffManager = _manager;
                    form.ValidationResults = relationshipStrengthValidationResults;
                    if (DialogResult.OK == form.ShowDialog())
                        {
                        // AcceptSelection replaces the list with every key that the strength
                        // validation returned.
                        if (ErrorResolution.AcceptSelection == form.Resolution)
                            checkedKeys = relationshipStrengthValidationResults.GetAllKeys();
                        // Otherwise, keep checkedKeys as they are.
                        }
                    else
                        {
                        // Cancel.
                        return new List<ECKey>();
                        }
                    }
                }

            // Without an external validator, the two built-in stages are the whole validation.
            if (null == _manager.ExternValidator)
                {
                return checkedKeys;
                }

            ExternValiationResults externValidationResults;

            using (new WaitCursor())
                {
                this.RaiseProcessStarted();
                this.RaiseProcessInProgress(LocalizedStrings.Validating, 10);
                externValidationResults = _manager.ExternValidator.Validate(_manager.Comparer, checkedKeys);
                // A reordered selection is taken over before errors are examined, so a commit that
                // goes ahead uses the validator's order.
                if (externValidationResults.SelectedKeysOrderChanged)
                    {
                    checkedKeys = externValidationResults.SelectedKeys;
                    }
                this.RaiseProcessInProgress(LocalizedStrings.Validating, 90);
                this.RaiseProcessFinished();
                }

            if (externValidationResults.HasErrors)
                {
                using (ExternValidationErrorResolutionForm form = new ExternValidationErrorResolutionForm())
                    {
                    form.DiffManager = _manager;
                    form.ValidationResults = externValidationResults;
                    if (DialogResult.OK == form.ShowDialog())
                        {
                        // AcceptSelection adopts every key from the external results.
                        if (ErrorResolution.AcceptSelection == form.Resolution)
                            checkedKeys = externValidationResults.GetAllKeys();
                        // Otherwise, keep checkedKeys as they are.
                        }
                    else
                        {
                        // Cancel.
                        return new List<ECKey>();
                        }
                    }
                }

            return checkedKeys;
            }

        private void CheckConnections()
            {
            // Throws the exception that ThrowingPolicy.Apply returns, with the localized message,
            // when either connection is missing.
            if (null == this.SourceConnection || null == this.TargetConnection)
                throw ThrowingPolicy.Apply<Exception>(new Exception(LocalizedStrings.SourceOrTargetConnectionIsNotEstablished));
            }

        private void DoCommit(List<ECKey> checkedKeys)
            {
            CommitAssistant commitAssistant = new CommitAssistant(_manager.Comparer);
            List<ECKey> nonDeletedKeys;
            using (new WaitCursor())
                {
                this.RaiseProcessStarted();
                try
                    {
                    this.RaiseProcessInProgress(LocalizedStrings.DiscoveringDeletedItems, 10);
                    // The assistant filters the keys against the source connection, and the list
                    // it returns replaces checkedKeys for the rest of the commit.
                    checkedKeys = commitAssistant.FilterOutNonDeleted(this.SourceConnection, checkedKeys, out nonDeletedKeys);
                    this.RaiseProcessInProgress(LocalizedStrings.DiscoveringDeletedItems, 100);
                    }
                finally
                    {
                    this.RaiseProcessFinished();
                    }
                }

            // If filtering leaves nothing, the commit ends without asking the user.
            if (0 == checkedKeys.Count)
                {
                // Nothing to do.
                return;
                }

            // The filtered key count fills the question; for example, 3 remaining keys format the
            // message with 3.
            String question = String.Format(System.Globalization.CultureInfo.InvariantCulture,
                LocalizedStrings._0ItemsWereSelectedAreYouSureYouWantToCommitThem, checkedKeys.Count);
            if (DialogResult.Yes == UIHelper.ShowQuestion(question))
                {
                try
                    {
                    using (CommitProgressDialog dialog = new CommitProgressDialog())
                        {
                        dialog.DiffManager = _manager;
                        // The commit sequences are disposed as soon as the dialog closes.
                        using (dialog.CommitSequences = commitAssistant.GetCommitSequences(checkedKeys, true))
                            {
                            dialog.ShowDialog();
                            }
                        }
                    }
                catch(Exception x)
                    {
                    // A failure is shown as a message instead of reaching the click handler.
                    UIHelper.ShowError(x.Message);
                    }
                finally
                    {
                    // The target is reloaded even after a failure, so the tree reflects the
                    // target's current data.
                    this.RenewTarget();
                    }
                }
            }

        private void UpdateButtonsState()
            {
            // Connect is enabled only when there is no connection at all, and Disconnect is its
            // opposite, so a single remaining connection still enables Disconnect and Query.
            this.buttonConnect.Enabled = (null == this.SourceConnection && null == this.TargetConnection);
            this.buttonDisconnect.Enabled = !this.buttonConnect.Enabled;
            this.buttonQuery.Enabled = this.buttonDisconnect.Enabled;
            // Refresh depends only on the data source type, not on the connections.
            this.buttonRefresh.Enabled = (this.DataSource is DataSource.Query || this.DataSource is DataSource.ExchangeDefinition);
            // Commit needs a connection, an editable tree and at least one checked node; the
            // tree's HasCheckedNodesChanged handler runs this method again.
            this.buttonCommit.Enabled = this.buttonDisconnect.Enabled && !this.IsReadOnly
                && this.innerDiffControl.DiffTree.HasCheckedNodes;
            // Each of these asks the persistence service for both policies.
            Boolean supportsFiles = this.SupportsFiles;
            Boolean supportsFolders = this.SupportsFolders;
            this.checkBoxLoadFiles.Enabled = supportsFiles;
            this.checkBoxLoadFolders.Enabled = supportsFolders;
            }

        private void SetSourceTargetLabels()
            {
            this.SourceLabel = Utility.ConnectionToString(this.SourceConnection); 
            this.TargetLabel = Utility.ConnectionToString(this.TargetConnection);
            }

        private void RaiseProcessStarted()
            {
            // Only the first push raises ProcessStarted. For example, RenewTarget calling
            // RenewViewInner moves the count 1, 2, 1, 0, raising ProcessStarted at 1 and
            // ProcessFinished at 0, once each.
            this._operationsStack.Push(new Object());
            if (this.ProcessStarted != null && this._operationsStack.Count == 1)
                this.ProcessStarted(this, EventArgs.Empty);
            }

        private void RaiseProcessFinished()
            {
            // The guard keeps an unmatched finish from calling Pop on an empty stack, which would
            // throw.
            if (this._operationsStack.Count > 0)
                this._operationsStack.Pop();
            if (this.ProcessFinished != null && this._operationsStack.Count == 0)
                this.ProcessFinished(this, EventArgs.Empty);
            }

        private void RaiseProcessInProgress(String status, int progress)
            {
            // Non-abortable reports: the Abort flag of these arguments is never read.
            if (this.ProcessInProgress != null)
                this.ProcessInProgress(this, new ProgressEventArgs(status, progress, false));
            }

        private void RaiseAbortableProcessInProgress(String status, int progress)
            {
            if (this.ProcessInProgress != null)
                {
                // The handler may set Abort on these same arguments, and the flag is checked after
                // it returns.
                ProgressEventArgs e = new ProgressEventArgs(status, progress, true);
                this.ProcessInProgress(this, e);
                if (e.Abort)
                    {
                    // Caught in ThreadProc, which ends the load without showing a message.
                    throw new ProcessAbortedException();
                    }
                }
            }

        /// <summary>
        /// Runs either on the background thread or synchronously. Progress reports, the view
        /// refresh and the final pop go through Invoke, while RenewSource and RenewTarget run on
        /// the calling thread. Progress reads 0 before the source read, 50 before the target read
        /// and 100 after it.
        /// </summary>
        private void ThreadProc()
            {
            try
                {
                this.Invoke(new DifferencingProgressHandler(this.RaiseAbortableProcessInProgress), LocalizedStrings.RetrievingSourceData, 0);
                this.DataSource.RenewSource();
                this.Invoke(new DifferencingProgressHandler(this.RaiseAbortableProcessInProgress), LocalizedStrings.RetrievingTargetData, 50);
                this.DataSource.RenewTarget();
                this.Invoke(new DifferencingProgressHandler(this.RaiseAbortableProcessInProgress), LocalizedStrings.RetrievingTargetData, 100);
                // The tree refresh is marshalled to the UI thread; its own stack entry is pushed
                // and popped before the finally block below.
                this.Invoke(new UpdateDelegate(this.RenewViewInner));
                }
            catch(Exception x)
                {
                // Control.Invoke rethrows a delegate's exception on the calling thread, which is
                // how an abort arrives here; it ends silently, while other errors are shown
                // through ShowMsg, which marshals itself.
                if (!(x is ProcessAbortedException))
                    this.ShowMsg(x.Message, MessageBoxButtons.OK, MessageBoxIcon.Error);
                }
            finally
                {
                // Pops the entry pushed by RenewAll, on the UI thread, whichever way the try block
                // exits.
                this.Invoke(new UpdateDelegate(this.RaiseProcessFinished));
                }
            }

        private void CheckIfProcessIsInProgress()
            {
            // Called at the start of every public method and of the IsReadOnly, NavigationMode,
            // Session and DataSource setters; the click handlers turn its exception into an error
            // message.
            if (this.IsProcessInProgress)
                throw new Exception(LocalizedStrings.SomeProcessIsInProgressPleaseWait);
            }

        private DialogResult ShowMsg(String text, MessageBoxButtons buttons, MessageBoxIcon icon)
            {
            // From a non-UI thread the method calls itself again through Invoke, so the box opens
            // on the UI thread, owned by this control and titled with the product name.
            if (this.InvokeRequired)
                return (DialogResult)this.Invoke(new ShowMessageDelegate(this.ShowMsg), text, buttons, icon);
            else
                return MessageBox.Show(this, text, Application.ProductName, buttons, icon);
            }

        #endregion


        #region Private event handlers

        /// <summary>
        /// The Connect, Refresh, Disconnect, Commit and query menu handlers each call the matching
        /// public method and show any exception, including the process-in-progress one, as an error
        /// message.
        /// </summary>
        private void buttonConnect_Click(object sender, EventArgs e)
            {
            try
                {
                this.Connect();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }
            }

        private void buttonQuery_Click(object sender, EventArgs e)
            {
            // Opens the query menu at the button's right edge; Location is relative to
            // panelButtons, which is why the menu is shown on that panel. For example, a button at
            // (8, 40) that is 75 wide gives (83, 40).
            System.Drawing.Point sourcePoint = this.buttonQuery.Location;
            System.Drawing.Point  targetPoint = new System.Drawing.Point(sourcePoint.X + this.buttonQuery.Width, this.buttonQuery.Location.Y);
            this.contextMenuQuery.Show(this.panelButtons, targetPoint);
            }

        private void miLoadQuery_Click(object sender, EventArgs e)
            {
            try
                {
                this.LoadQuery();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }
            }

        private void miBuildQuery_Click(object sender, EventArgs e)
            {
            try
                {
                this.BuildQuery();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }
            }

        private void buttonRefresh_Click(object sender, EventArgs e)
            {
            try
                {
                this.RenewAll();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }
            }

        private void buttonDisconnect_Click(object sender, EventArgs e)
            {
            try
                {
                this.Disconnect();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }
            }

        private void buttonCommit_Click(object sender, EventArgs e)
            {
            try
                {
                this.Commit();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError(ex.Message);
                }

            }

        /// <summary>
        /// Recomputes the Commit button state when checks change, then forwards the event with this
        /// control as sender.
        /// </summary>
        private void DiffTree_HasCheckedNodesChanged(object sender, EventArgs e)
            {
            this.UpdateButtonsState();
            if (this.HasCheckedNodesChanged != null)
                this.HasCheckedNodesChanged(this, EventArgs.Empty);
            }

        /// <summary>
        /// Tree progress and start/finish events are forwarded into this control's own stack and
        /// events.
        /// </summary>
        private void DiffTree_ProcessInProgress(object sender, ProgressEventArgs e)
            {
            this.RaiseProcessInProgress(e.Status, e.Progress);
            }

        private void DiffTree_ProcessFinished(object sender, EventArgs e)
            {
            this.RaiseProcessFinished();
            }

        private void DiffTree_ProcessStarted(object sender, EventArgs e)
            {
            this.RaiseProcessStarted();
            }

        /// <summary>
        /// Keeps an exchange definition's option in step with the box, using the effective value;
        /// for other data sources the box is read only by CreateDefinition.
        /// </summary>
        private void checkBoxLoadFiles_CheckedChanged(object sender, EventArgs e)
            {
            if (this.DataSource is DataSource.ExchangeDefinition)
                ((DataSource.ExchangeDefinition)this.DataSource).Definition.Options.PassFiles = this.LoadFiles;
            }

        private void checkBoxLoadFolders_CheckedChanged(object sender, EventArgs e)
            {
            if (this.DataSource is DataSource.ExchangeDefinition)
                ((DataSource.ExchangeDefinition)this.DataSource).Definition.Options.PassFolders = this.LoadFolders;
            }

        #endregion


        #region Private types

        /// <summary>
        /// Private signal used only to abort a threaded reload from a progress handler.
        /// </summary>
        [Serializable]
        class ProcessAbortedException : Exception
            {
            public ProcessAbortedException()
                {
                }

            public ProcessAbortedException(String message)
                : base(message)
                {
                }

            public ProcessAbortedException(String message, Exception innerException)
                : base(message, innerException)
                {
                }

            protected ProcessAbortedException(System.Runtime.Serialization.SerializationInfo serializationInfo, System.Runtime.Serialization.StreamingContext streamingContext)
                : base(serializationInfo, streamingContext)
                {
                }
            }

        /// <summary>
        /// Delegate types passed to Control.Invoke to marshal calls onto the UI thread.
        /// </summary>
        delegate void UpdateDelegate();
        delegate DialogResult ShowMessageDelegate(String text, MessageBoxButtons buttons, MessageBoxIcon icon);
        delegate void DifferencingProgressHandler(String status, int progress);
        #endregion
        }
    }
