/*
 * Compares the source and target repositories of an exchange definition and lets the user commit
 * the differences they check. RunDifferencing validates the definition and then shows the form
 * modally. The Load handler restores the saved window layout, opens both connections, validates
 * the definition's queries against them, and gives DiffControl its data source. DiffControl's
 * process events drive shared flags that disable Commit and block closing while work runs.
 * Pressing Escape during an abortable process sets an abort request, which the next progress event
 * passes on; when the process finishes, the form closes.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Globalization;
using Bentley.Exceptions;
using Bentley.ECExchange;
using Bentley.ECExchange.Differencing;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Repository compare and merge form. 
    /// </summary>
    public partial class RepositoryDiffForm : Form
        {
        /// <summary>
        /// Setting this through the Definition property closes any connections opened for the
        /// previous definition.
        /// </summary>
        private Definition  _definition        = null;
        private Bentley.ECSystem.Repository.RepositoryConnection
                            _sourceConnection  = null;
        private Bentley.ECSystem.Repository.RepositoryConnection
                            _targetConnection  = null;
        private Bentley.ECSystem.Session.ECSession _session = null;
        /// <summary>
        /// Created in OnClosing and disposed at the end of Dispose, so the wait cursor stays on
        /// through closing and teardown.
        /// </summary>
        private WaitCursor  _whileClosingWaitCursor = null;

        /// <summary>
        /// True from DiffControl's ProcessStarted until ProcessFinished; while true, Commit stays
        /// disabled and closing is cancelled.
        /// </summary>
        private bool        _someProcessIsInProgress = false;
        /// <summary>
        /// Set by the first progress event that supports aborting; Escape is ignored unless this is
        /// true.
        /// </summary>
        private bool        _abortableProcessIsInProgress = false;
        /// <summary>
        /// Nothing shown here resets this, so once Escape is honored, the form closes when the
        /// current process finishes.
        /// </summary>
        private bool        _aborted = false;

        /// <summary>
        /// Initializes a new instance of the <see cref="RepositoryDiffForm"/> class.
        /// </summary>
        public RepositoryDiffForm ()
            {
            this.InitializeComponent ();
            // Replaces the Groups mode that InitializeComponent sets.
            diffControl.NavigationMode = DiffNavigationMode.Hierarchy;
            // Links the progress display to the diff control.
            progressControl.DiffControl = diffControl;
            }

        /// <summary>
        /// Gets or sets the exchange definition.
        /// </summary>
        /// <value>The exchange definition.</value>
        public Definition Definition
            {
            get { return _definition;  }
            set
                {
                // Assigning the same instance again leaves the open connections in place.
                if (_definition != value)
                    {
                    CloseConnections ();
                    _definition = value;
                    }
                }
            }

        /// <summary>
        /// Gets or sets the EC session.
        /// </summary>
        /// <value>The EC session.</value>
        public Bentley.ECSystem.Session.ECSession ECSession
            {
            get { return _session;  }
            set { _session = value;  }
            }
        /// <summary>
        /// Sets/gets an extern hasher.
        /// </summary>
        /// <value>The extern hasher.</value>
        public InstanceHasher ExternHasher
            {
            get {return diffControl.ExternHasher; }
            set {diffControl.ExternHasher = value;}
            }
        /// <summary>
        /// Sets/gets an extern comparer.
        /// </summary>
        /// <value>The extern comparer.</value>
        public InstanceComparer InstanceComparer
            {
            get {return diffControl.InstanceComparer; }
            set {diffControl.InstanceComparer = value;}
            }


        /// <summary>
        /// Runs the repository differencing.
        /// </summary>
        public void RunDifferencing ()
            {
            // Checked before any validation, so a missing definition fails before the wait cursor
            // or form appears.
            if (this.Definition == null)
                throw new ProgrammerException (LocalizedStrings.DefinitionIsNotSpecified);

            using (new WaitCursor ())
                {
                // Both validations can throw out of RunDifferencing, so an unsupported definition
                // is rejected before the form is shown.
                ValidateTarget ();
                ValidateSchemas ();
                }

            // Blocks until the form is closed.
            this.ShowDialog (); // calls RepositoryDiffForm_Load
            }

        // Connections
        //-----------------------------------------------------------------------------------------
        private void OpenConnections ()
            {
            var service = Bentley.ECSystem.Repository.RepositoryConnectionServiceFactory.GetService ();
            try
                {
                // The connections are opened on the UI thread, so DoEvents lets the status text
                // repaint before each blocking Open.
                progressControl.Status = LocalizedStrings.ConnectingSource;
                progressControl.OnStartProcess ();
                Application.DoEvents ();
                _sourceConnection = service.Open (_session, Definition.Source.RepositoryIdentifier, Definition.Source.ConnectionInfo, null);

                progressControl.Status = LocalizedStrings.ConnectingTarget;
                // 50 marks the midpoint between the two opens.
                progressControl.Progress = 50;
                Application.DoEvents ();
                _targetConnection = service.Open (_session, Definition.Target.RepositoryIdentifier, Definition.Target.ConnectionInfo, null);

                // Load later reads these connections back through diffControl.SourceConnection and
                // TargetConnection.
                diffControl.SetConnections (_sourceConnection, _targetConnection);

                progressControl.OnFinishProcess ();
                Application.DoEvents ();
                }
            catch
                {
                // Releases whichever connection did open, for example the source when the target
                // fails, then rethrows to the Load handler, which shows the error and closes the
                // form.
                CloseConnections ();
                throw;
                }
            }

        private void CloseConnections ()
            {
            // Each field is nulled after closing, so the repeated calls from the Definition
            // setter, a failed open and Dispose close each connection only once.
            var service = Bentley.ECSystem.Repository.RepositoryConnectionServiceFactory.GetService ();
            if (_sourceConnection != null)
                {
                service.Close (_sourceConnection, null);
                _sourceConnection = null;
                }

            if (_targetConnection != null)
                {
                service.Close (_targetConnection, null);
                _targetConnection = null;
                }
            }

        /// <summary>
        /// load UI values from settings
        /// </summary>
        private void LoadUISettings ()
            {
            // Restores the bounds saved by the Resize and Move handlers.
            Settings.Preferences.LoadControlState(this.Name, (Control)this, true, true);

            // Window state must be set after maximizing and only on visible control.
            Visible = false;
            string ss = Settings.Preferences.GetAttribute (this.Name, "WindowState");
            // Matches the enum name written by SaveUISettings; any other value, including a
            // missing attribute, gives Normal.
            if (ss == FormWindowState.Maximized.ToString())
                WindowState = FormWindowState.Maximized;
            else
                WindowState = FormWindowState.Normal;
            }

        /// <summary>
        /// save UI values to settings
        /// </summary>
        private void SaveUISettings ()
            {
            // Only the window state is stored here; the bounds are saved as the window is resized
            // or moved.
            Settings.Preferences.SetAttribute (this.Name, "WindowState", WindowState.ToString ());
            }

        /// <summary>
        /// Updates the state of the controls.
        /// </summary>
        private void UpdateControlsState ()
            {
            // Commit needs both an idle diff control and at least one checked node.
            buttonCommit.Enabled = !_someProcessIsInProgress && diffControl.HasCheckedNodes;
            }

        private void ValidateTarget ()
            {
            // A definition that asks for the target to be created during the exchange is rejected
            // here.
            if (Definition.Target.CreationInfo != null  &&  Definition.Target.CreationInfo.CreateOnExchange)
                {
                throw new Exception (
                    string.Format (CultureInfo.InvariantCulture,
                                   LocalizedStrings.Definition0HasCreateTargetOptionThisIsNotSupported,
                                   Definition.Name)
                                   );
                }
            }

        private void ValidateSchemas ()
            {
            try
                {
                using (DefinitionAnalyzer analyzer = new DefinitionAnalyzer(Definition))
                    {
                    string[] schemaNames = analyzer.GetCommonSchemaNames();
                    // Raises a plain Exception, which the DefinitionAnalyzerException catch below
                    // does not handle, so it propagates out of RunDifferencing.
                    if (schemaNames == null  ||  schemaNames.Length == 0)
                        {
                        throw new Exception (
                            string.Format (CultureInfo.InvariantCulture,
                                           LocalizedStrings.SourceAndTargetOf0HaveNoCommonSchemas,
                                           Definition.Name)
                                           );
                        }
                    }
                }
            catch (DefinitionAnalyzerException ex)
                {
                // Analyzer failures are only reported, and differencing goes on.
                UIHelper.ShowError(ex.Message);
                }
            }

        //-----------------------------------------------------------------------------------------
        // Form events
        protected override void OnClosing (CancelEventArgs e)
            {
            if (_someProcessIsInProgress)
                {
                // Closing is refused while DiffControl reports a running process; the user must
                // wait or abort with Escape.
                e.Cancel = true;
                }
            else
                {
                // Disposed in Dispose, after connections and components are released.
                _whileClosingWaitCursor = new WaitCursor ();
                SaveUISettings ();
                base.OnClosing (e);
                }
            }

        private void RepositoryDiffForm_Load (object sender, EventArgs e)
            {
            try
                {
                // The form is hidden while the window state is applied, then shown so that
                // connection progress is visible during the remaining steps.
                LoadUISettings ();
                this.Show ();
                OpenConnections ();
                // Runs only after both connections are open, since it checks the queries against
                // them.
                Definition.Queries.ValidateAgainstConnections (diffControl.SourceConnection, diffControl.TargetConnection);
                // Commit is evaluated before the data source is set and before RenewAll.
                UpdateControlsState ();
                diffControl.DataSource = new DataSource.ExchangeDefinition (_definition);
                diffControl.RenewAll ();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError (ex.Message);
                // Any failure in these steps shows its message and closes the form; ShowDialog in
                // RunDifferencing then returns.
                Close ();
                }
            }

        // Don't use form size due to minimum size restrictions
        private void RepositoryDiffForm_Resize (object sender, EventArgs e)
            {
            // Saving only in the Normal state keeps the restore bounds from being overwritten by
            // maximized or minimized sizes.
            if (WindowState == FormWindowState.Normal)
                Settings.Preferences.SaveControlState(this.Name, (Control)this, true, true);
            }
        
        private void RepositoryDiffForm_Move (object sender, EventArgs e)
            {
            if (WindowState == FormWindowState.Normal)
                Settings.Preferences.SaveControlState(this.Name, (Control)this, true, true);
            }

        private void buttonCommit_Click (object sender, EventArgs e)
            {
            try
                {
                // Commit errors are shown without closing the form, and the button state is
                // refreshed whether or not the commit succeeded.
                diffControl.Commit ();
                }
            catch (Exception ex)
                {
                UIHelper.ShowError (ex.Message);
                }
            this.UpdateControlsState ();
            }

        // DiffControl events
        //-----------------------------------------------------------------------------------------
        private void diffControl_HasCheckedNodesChanged (object sender, EventArgs e)
            {
            UpdateControlsState ();
            }

        private void diffControl_ProcessStarted (object sender, EventArgs e)
            {
            _someProcessIsInProgress = true;
            // Disabled directly, since UpdateControlsState would give the same result now that the
            // flag is set.
            buttonCommit.Enabled = false;
            }

        private void diffControl_ProcessFinished (object sender, EventArgs e)
            {
            _someProcessIsInProgress    = false;
            // Both flags are cleared so the next process must report abort support again before
            // Escape is honored.
            _abortableProcessIsInProgress = false;
            UpdateControlsState ();
            // Closing happens only now, because OnClosing would have cancelled it while the
            // process was running.
            if (_aborted)
                this.Close ();
            }

        private void RepositoryDiffForm_KeyPress (object sender, KeyPressEventArgs e)
            {
            // KeyPreview lets the form see Escape before the focused child control; the abort
            // itself is requested by the next progress event.
            if (_abortableProcessIsInProgress  &&  e.KeyChar == (char)Keys.Escape)
            {
                _aborted = true;
                progressControl.Status = LocalizedStrings.AbortingDifferencing;
            }
            }

        private void diffControl_ProcessInProgress (object sender, ProgressEventArgs e)
            {
            // 'supportsAborting' applies to only a few cases (see: ProgressEventArgs)
            if (e.SupportsAborting)
                _abortableProcessIsInProgress = true;

            // Abort is requested only on events that support it, so a pending abort waits for such
            // an event.
            if (_aborted && e.SupportsAborting)
                {
                e.Abort = true;
                progressControl.Status = LocalizedStrings.AbortingDifferencing;
                }
            }

        // Dispose
        //-----------------------------------------------------------------------------------------
        /// <summary>
        /// Releases unmanaged and - optionally - managed resources
        /// </summary>
        /// <param name="disposing"><c>true</c> to release both managed and unmanaged resources; <c>false</c> to release only unmanaged resources.</param>
        protected override void Dispose (bool disposing)
            {
            // Runs whether or not disposing is true.
            CloseConnections ();

            if (disposing && (components != null))
                components.Dispose();
            base.Dispose (disposing);

            if (_whileClosingWaitCursor != null)
                _whileClosingWaitCursor.Dispose ();
            }
        }
    }
