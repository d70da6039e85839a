/*
 * A user control that edits one exchange definition: it has source and target connection panels on
 * a split pane, and exchange options plus a query list below a second splitter. Assigning
 * Definition pushes its source, target and queries into the child controls. It then recomputes the
 * exchange-option policies from both plugins and can show warnings. Later, child events flow back.
 * A plugin change on one side narrows the allowed plugin IDs on the other side and re-runs policy
 * handling. Connection, query and option updates all go through RaiseUpdated, which notifies
 * listeners and refreshes the query list. The query list gets the source connection lazily, when
 * it asks for one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using Bentley.ECExchange;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Provides UI for manipulating source and target ECPlugins and <see cref="Definition"/> in general.
    /// </summary>
    public class DefinitionPropertiesControl : UserControl
        { 
        /// <summary>
        /// When true, assigning a new Definition ends by checking both plugins and showing message
        /// boxes for any problems found.
        /// </summary>
        private bool _showWarnings = false;
        /// <summary>
        /// Raised only while the Definition setter rewires the child controls. Any HandlePolicies
        /// call made during that time, such as one from an ECPluginChanged handler, returns at
        /// once, so the setter can run it once at the end.
        /// </summary>
        private bool _suspendPolicyHandling = false;
        /// <summary>
        /// Owned by the designer's components container, so it is disposed together with it in
        /// Dispose.
        /// </summary>
        private ToolTip _toolTip;
        /// <summary>
        /// Backing field for Definition. AllowedSourceIDs and AllowedTargetIDs dereference it, so
        /// every caller of those checks it for null or has just assigned it.
        /// </summary>
        private Definition _definition;
        /// <summary>
        /// Source panel width as a fraction of the source/target panel width, so the split keeps
        /// its proportion on resize. For example, 300 of 1000 pixels gives 0.3. The default 0.5
        /// splits the panel in half.
        /// </summary>
        private double fSplitSourceTargetDeltaX = 0.5;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Panel panelSessionDetails;
        private System.Windows.Forms.Splitter splitterDetailsQueries;
        private System.Windows.Forms.Panel panelSourceTarget;
        private System.Windows.Forms.Panel panelTarget;
        private System.Windows.Forms.Splitter splitterSourceTarget;
        private System.Windows.Forms.Panel panelSource;
        private System.Windows.Forms.Panel panelQueries;
        private QueryListControl queryList;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.Panel panelTargetConnectionInfo;
        private System.Windows.Forms.Panel panelSourceConnectionInfo;
        private RepositoryConnectionInfoControl connectionInfoTarget;
        private RepositoryConnectionInfoControl connectionInfoSource;
        private ExchangeOptionsControl exOptionsControl;
        private System.Windows.Forms.Label label2;
        private Bentley.UI.Controls.WinForms.BorderedPanel borderedPanel;

        #region ... Initialization and disposing ...

        /// <summary>
        /// Default Constructor
        /// </summary>
        public DefinitionPropertiesControl ()
            {
            // Must run first, because it creates components, imageList and all child controls that
            // the following lines use.
            InitializeComponent ();

            // Passing components ties the tooltip's lifetime to this control, since Dispose
            // disposes that container.
            _toolTip = new ToolTip (components);
            _toolTip.IsBalloon = false;

            // UIHelper.LoadImages reads the embedded bitmap and makes the colour of its top-left
            // pixel transparent. It then appends the bitmap as a strip to imageList, after any
            // images InitializeComponent already loaded. A failure is only written to the trace,
            // so a missing resource leaves the list as the designer filled it.
            UIHelper.LoadImages(imageList, "Bentley.ECExchangeApplication.Controls.Resources.SessionIcons.bmp");
            }

        #endregion ... Initialization and disposing ...

        #region ... Public properties ...

        /// <summary>
        /// Gets and sets the flag indicates if we need to display warnings when exchange is not supported or there is something wrong with ECPlugins
        /// </summary>
        public bool ShowWarnings
            {
            // A plain flag. Changing it does not re-run the warnings for the current definition;
            // it only affects the next definition assignment.
            get { return _showWarnings; }
            set { _showWarnings = value; }
            }

        /// <summary>
        /// Gets and sets the current <see cref="Definition"/> instance 
        /// </summary>
        public Definition Definition
            {
            get { return _definition; }
            set
                {
                // Assigning the instance that is already current does nothing: no connections are
                // closed and no warnings are shown again.
                if (Definition != value)
                    {
                    // Cleared in the finally block, so an exception from a child control cannot
                    // leave policy handling switched off for good.
                    _suspendPolicyHandling = true;

                    // The order matters. Old connections are closed while _definition still refers
                    // to the old definition. The field is then assigned before AllowedSourceIDs
                    // and AllowedTargetIDs are read, because both read Definition.
                    try
                        {
                        // doing cleanup
                        if (_definition != null)
                            CloseConnections ();

                        // assigning new
                        _definition = value;

                        // initializing new
                        exOptionsControl.Definition = value;

                        // A null definition clears every child binding, so the panels keep no
                        // connection info, plugin ID or queries from the previous definition.
                        if (value == null)
                            {
                            // we need to reset it to prevent attemps of creation of connections with empty connection info objects and, as result, an exception
                            connectionInfoSource.RepositoryConnectionInfo = null;
                            // Clearing the target as well as the source means neither panel can
                            // open a connection for a definition that is gone.
                            connectionInfoTarget.RepositoryConnectionInfo = null;
                            // The query list also gives up the source connection closed above, and
                            // its plugin ID and queries, so it shows nothing.
                            queryList.Connection = null;
                            queryList.ECPluginID = null;
                            queryList.Queries = null;
                            }
                        else
                            {
                            // Connection info is assigned first because the allowed-ID filters and
                            // the ECPluginInfo read on the following lines depend on the new
                            // source and target.
                            connectionInfoSource.RepositoryConnectionInfo = value.Source;
                            connectionInfoTarget.RepositoryConnectionInfo = value.Target;
                            // The two filters cross over: source choices are limited by the
                            // target, and target choices by the source.
                            connectionInfoSource.AllowedECPluginIDs = AllowedSourceIDs;
                            connectionInfoTarget.AllowedECPluginIDs = AllowedTargetIDs;
                            // The query list is keyed to the source plugin, or to null when the
                            // source panel has no plugin info.
                            queryList.ECPluginID = (connectionInfoSource.ECPluginInfo != null) ? connectionInfoSource.ECPluginInfo.ID : null;
                            queryList.Queries = value.Queries;
                            }
                        }
                    finally
                        {
                        // Re-enabled before HandlePolicies below, or that call would return
                        // without doing anything.
                        _suspendPolicyHandling = false;
                        }

                    // Runs exactly once for the new definition, now that both connection panels
                    // hold their final plugin info.
                    HandlePolicies();

                    // after we set all properties we need to check if exchange possibile and do some validation if necessary
                    if (ShowWarnings)
                        DisplayWarnings ();
                    }
                }
            }

        /// <summary>
        /// Gets or sets the current ECSession
        /// </summary>
        public ECSession ECSession
            {
            // Reads only the source panel's session. The setter gives the same session to both
            // panels, so the two agree unless one panel's session is changed directly.
            get { return connectionInfoSource.ECSession; }
            set
                {
                connectionInfoSource.ECSession = value;
                connectionInfoTarget.ECSession = value;
                }
            }

        #endregion ... Public properties ...

        /// <summary>
        /// Raised when the definition was updated (queries, options or connection info)
        /// </summary>
        public event EventHandler DefinitionUpdated;

        /// <summary>
        /// Loads layout for this control
        /// </summary>
        public void LoadLayout ()
            {
            // Restores both splitters, then derives the ratio from the restored panel sizes. For
            // example, a restored source width of 420 in an 840-pixel panel gives 0.5, which later
            // resizes preserve.
            Settings.Preferences.LoadControlState (Name, splitterDetailsQueries);
            Settings.Preferences.LoadControlState (Name, splitterSourceTarget);
            // Recomputed here because the restored splitter position replaces the default
            // half-and-half split.
            fSplitSourceTargetDeltaX = (double) panelSource.Width / panelSourceTarget.Width;
            // The key joins this control's name with the child's name, so the source and target
            // list views keep separate column widths.
            Settings.LoadListViewColumnsWidths (Name + connectionInfoSource.Name, connectionInfoSource.listView);
            Settings.LoadListViewColumnsWidths (Name + connectionInfoTarget.Name, connectionInfoTarget.listView);
            }

        /// <summary>
        /// Saves layout for this control
        /// </summary>
        public void SaveLayout ()
            {
            // Uses the same keys as LoadLayout, so a later load restores exactly what is saved
            // here.
            Settings.Preferences.SaveControlState (Name, splitterDetailsQueries);
            Settings.Preferences.SaveControlState (Name, splitterSourceTarget);
            Settings.SaveListViewColumnsWidths (Name + connectionInfoSource.Name, connectionInfoSource.listView);
            Settings.SaveListViewColumnsWidths (Name + connectionInfoTarget.Name, connectionInfoTarget.listView);
            }

        #region ... Source/Target methods/properties ...

        /// <summary>
        ///     Gets the source repository connection
        /// </summary>
        public RepositoryConnection SourceConnection
            {
            // Whatever the source panel currently holds. This may be null until OpenSource or
            // queryList_NeedsConnection opens it.
            get { return connectionInfoSource.Connection; }
            }

        /// <summary>
        ///    Gets the target repository connection
        /// </summary>
        public RepositoryConnection TargetConnection
            {
            get { return connectionInfoTarget.Connection; }
            }

        /// <summary>
        ///  Gets the flag indicating if we need to create target connection
        /// </summary> 
        public bool CreateTarget
            {
            // Taken directly from the target panel's Create flag.
            get { return connectionInfoTarget.Create; }
            }

        /// <summary>
        /// Opens source connection
        /// </summary>
        /// <returns>Source connection</returns>
        public RepositoryConnection OpenSource ()
            {
            // Delegates to the source panel. The query list is not updated here; it picks up the
            // connection in connectionInfoSourceTarget_ConnectionInfoUpdated or
            // queryList_NeedsConnection.
            return connectionInfoSource.OpenConnection ();
            }

        /// <summary>
        /// Opens target connection
        /// </summary>
        /// <returns>Target connecion</returns>
        public RepositoryConnection OpenTarget ()
            {
            return connectionInfoTarget.OpenConnection ();
            }

        /// <summary>
        /// Closes the source repository connection
        /// </summary>
        public void CloseSource ()
            {
            // Only closes a connection that exists, so calling this twice or with nothing open is
            // harmless.
            if (connectionInfoSource.Connection != null)
                connectionInfoSource.CloseConnection ();

            // Cleared in every case, so the query list is left with no connection once the source
            // is closed.
            queryList.Connection = null;
            }

        /// <summary>
        /// Closes the target repository connection
        /// </summary>
        public void CloseTarget ()
            {
            // Target counterpart of CloseSource. The query list holds only the source connection,
            // so there is nothing else to reset here.
            if (connectionInfoTarget.Connection != null)
                connectionInfoTarget.CloseConnection ();
            }

        /// <summary>
        /// Closes both source and target connection
        /// </summary>
        public void CloseConnections ()
            {
            // Called by the Definition setter before switching definitions and by Dispose.
            CloseSource ();
            CloseTarget ();
            }

        /// <summary>
        /// Gets the source <see cref="ECPluginInfo"/>
        /// </summary>
        public ECPluginInfo SourceInfo
            {
            // Can be null, for example after Definition is set to null. DisplayWarnings and
            // HandlePolicies both check for that.
            get { return connectionInfoSource.ECPluginInfo; }
            }

        /// <summary>
        /// Gets the target <see cref="ECPluginInfo"/>
        /// </summary>
        public ECPluginInfo TargetInfo
            {
            get { return connectionInfoTarget.ECPluginInfo; }
            }
        #endregion ... Source/Target methods/properties ...

        #region ... Private methods/properties ...

        /// <summary>
        /// Gets the list of allowed source ids. This list depends on current target
        /// </summary>
        private List<string> AllowedSourceIDs
            {
            // Requires a non-null Definition. Every caller either runs after a non-null assignment
            // or checks Definition first.
            get { return ConfigurationManager.GetAllowedSourceIDs (Definition.Target); }
            }

        /// <summary>
        /// Gets the list of allowed target ids. This list depends on current source
        /// </summary>
        private List<string> AllowedTargetIDs
            {
            // Requires a non-null Definition, like AllowedSourceIDs.
            get { return ConfigurationManager.GetAllowedTargetIDs (Definition.Source); }
            }

        /// <summary>
        /// Checks if exchange is possible and displays appropriate warnings
        /// </summary>
        private void DisplayWarnings ()
            {
            // Does nothing unless both sides have plugin info. Each side can produce at most one
            // of its own warnings, plus one shared warning for an unsupported pair.
            ECPluginInfo source = SourceInfo;
            ECPluginInfo target = TargetInfo;

            if (source != null && target != null)
                {
                // Registration is checked before availability, so an unregistered plugin gets only
                // the not-registered warning, showing its label, and never the availability
                // warning.
                if (!source.IsRegistered)
                    {
                    string warning = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.SourceRepository0IsNotRegistered, source.Label);
                    UIHelper.ShowWarning (warning);
                    }
                else if (!source.IsAvailable)
                    {
                    // The not-available message shows the plugin ID rather than its label.
                    string warning = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.SourceRepository0IsNotAvailable, source.ID);
                    UIHelper.ShowWarning (warning);
                    }

                // Checked independently of the source, so a definition with two bad plugins can
                // show two warnings in a row.
                if (!target.IsRegistered)
                    {
                    string warning = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.TargetRepository0IsNotRegistered, target.Label);
                    UIHelper.ShowWarning (warning);
                    }
                else if (!target.IsAvailable)
                    {
                    string warning = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.TargetRepository0IsNotAvailable, target.ID);
                    UIHelper.ShowWarning (warning);
                    }

                // Whether the pair is supported is asked only when both plugins are registered.
                // The two not-registered warnings above already cover the other cases.
                if (source.IsRegistered && target.IsRegistered && !ConfigurationManager.IsExchangeSupported (Definition))
                    {
                    // Each warning is its own modal message box. The user closes them one after
                    // another, and the setter returns only after the last one.
                    string warning = string.Format (CultureInfo.InvariantCulture, LocalizedStrings.ExchangeFrom0To1IsNotSupported, source.Label, target.Label);
                    UIHelper.ShowWarning (warning);
                    }
                }
            }

        /// <summary>
        /// Raises <see cref="DefinitionUpdated"/> event
        /// </summary>
        private void RaiseUpdated ()
            {
            // Listeners are notified before the query list refreshes. A handler that changes the
            // definition therefore has its changes reflected in the refresh.
            if (DefinitionUpdated != null)
                DefinitionUpdated (this, EventArgs.Empty);

            // Runs even when no one is subscribed, so the query list stays current after every
            // update.
            queryList.RefreshContent ();
            }
        #endregion ... Private methods/properties ...

        /// <summary>
        /// Passes both plugins' policies to the options control so it can adjust the exchange
        /// options. When any piece is missing, it passes nulls instead.
        /// </summary>
        private void HandlePolicies ()
            {
            // The Definition setter sets this flag so that it can call this method once, after all
            // child controls are updated.
            if (_suspendPolicyHandling)
                return;

            if (Definition == null || SourceInfo == null || TargetInfo == null)
                {
                // Passing nulls covers no definition and either side without plugin info. The
                // options control never receives one policy without the other.
                exOptionsControl.HandlePolicies (null, null);
                return;
                }
            exOptionsControl.HandlePolicies (connectionInfoSource.ECPluginPolicy, connectionInfoTarget.ECPluginPolicy);
            }

        #region ... Events handlers ...

        private void splitterSourceTarget_SplitterMoved (object sender, SplitterEventArgs e)
            {
            // Stores the new split as a fraction. For example, SplitPosition 450 in a 900-pixel
            // panel gives 0.5.
            fSplitSourceTargetDeltaX = (double) splitterSourceTarget.SplitPosition / panelSourceTarget.Width;
            }

        private void splitterSourceTarget_DoubleClick (object sender, EventArgs e)
            {
            // Centres the split. For example, a 900-pixel panel gets a split position of 450.
            splitterSourceTarget.SplitPosition = panelSourceTarget.Width/2;
            }

        /// <summary>
        /// Wired to the inner details panel's Resize event. It re-sizes the query panel and the
        /// source panel on every resize.
        /// </summary>
        private void panelSessionDetails_Resize (object sender, System.EventArgs e)
            {
            // Keeps at least MinExtra pixels for the source/target area. For example, with Height
            // 400 and MinExtra 100, a 350-pixel query panel shrinks to 300.
            int height = Height  - splitterDetailsQueries.MinExtra;
            // The height > 0 check skips shrinking when the control is shorter than MinExtra, so
            // the query panel is never given a zero or negative height.
            if  (panelQueries.Height > height && height > 0)
                panelQueries.Height = height;
                
            // Re-applies the stored ratio. For example, 0.3 of a 1200-pixel panel gives a
            // 360-pixel source panel.
            panelSource.Width = (int) (panelSourceTarget.Width * fSplitSourceTargetDeltaX);
            }

        private void definitionUpdated (object sender, EventArgs e)
            {
            // Handler for the query list's QueriesUpdated event, so query edits raise
            // DefinitionUpdated like the other edits do.
            RaiseUpdated ();
            }

        /// <summary>
        /// Called when the options control has adjusted options to match the plugin policies. A
        /// warning tooltip tells the user about it, anchored at the top-right corner of the options
        /// control.
        /// </summary>
        private void exOptionsControl_ResourceOptionsUpdated (object sender, EventArgs e)
            {
            _toolTip.ToolTipIcon = ToolTipIcon.Warning;
            _toolTip.ToolTipTitle = LocalizedStrings.PolicyMismatch;
            // Shown twice at the same point. The second call, with a 3000 ms duration, decides how
            // long the message stays up.
            _toolTip.Show (LocalizedStrings.ExchangeOptionsHaveBeenChangedAccordingPolicyCheckResults, exOptionsControl,
                           new Point (exOptionsControl.Width, 0), 1);
            _toolTip.Show (LocalizedStrings.ExchangeOptionsHaveBeenChangedAccordingPolicyCheckResults, exOptionsControl,
                           new Point (exOptionsControl.Width, 0), 3000);
            // Policy-driven changes alter the definition's options, so listeners are notified just
            // as for user edits.
            RaiseUpdated ();
            }

        private void exOptionsControl_OptionsUpdated (object sender, EventArgs e)
            {
            RaiseUpdated ();
            }

        /// <summary>
        /// A new source plugin changes which targets are allowed. The target filter is rebuilt only
        /// when a definition exists, because AllowedTargetIDs reads it.
        /// </summary>
        private void connectionInfoSource_ECPluginChanged (object sender, EventArgs e)
            {
            if (Definition != null)
                connectionInfoTarget.AllowedECPluginIDs = AllowedTargetIDs;
            // Keeps the query list keyed to the current source plugin, or to null when there is
            // none.
            queryList.ECPluginID = (connectionInfoSource.ECPluginInfo != null) ? connectionInfoSource.ECPluginInfo.ID : null;
            // Returns at once while the Definition setter is running, and otherwise re-sends both
            // plugin policies.
            HandlePolicies ();
            }

        /// <summary>
        /// Mirror of the source handler: a new target plugin rebuilds the source filter. The query
        /// list depends only on the source, so it is left alone.
        /// </summary>
        private void connectionInfoTarget_ECPluginChanged (object sender, EventArgs e)
            {
            if (Definition != null)
                connectionInfoSource.AllowedECPluginIDs = AllowedSourceIDs;
            HandlePolicies ();
            }

        /// <summary>
        /// Shared by both connection panels. It notifies listeners, resyncs the query list with the
        /// source connection, and checks the queries against the target connection, which may be
        /// null.
        /// </summary>
        private void connectionInfoSourceTarget_ConnectionInfoUpdated (object sender, EventArgs e)
            {
            RaiseUpdated ();

            // we cannot set queryList.Connection to source connection because it's not open at time when panels got updated, 
            // apparently we are from other thread, so the reentrancy issues, so we need to check and set it in here 

            if (queryList.Connection != connectionInfoSource.Connection)
                queryList.Connection = connectionInfoSource.Connection;

            // Runs on every update from either panel, so query validity follows changes to the
            // target as well as the source.
            queryList.ValidateQueries (connectionInfoTarget.Connection);
            }

        /// <summary>
        /// Raised by the query list when it needs a source connection. The source is opened only if
        /// not already open, and whatever the panel then holds is handed over, which may still be
        /// null.
        /// </summary>
        private void queryList_NeedsConnection (object sender, EventArgs e)
            {
            if (connectionInfoSource.Connection == null)
                connectionInfoSource.OpenConnection ();

            // see comments in connectionInfoSourceTarget_ConnectionInfoUpdated method
            queryList.Connection = connectionInfoSource.Connection;
            }
        #endregion ... Events handlers ...

        #region Component Designer generated code

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            // Connections are closed only when disposing is true, because closing them goes
            // through child controls that must not be touched from the finalizer.
            if (disposing)
                {
                // Closes through the child panels before components is disposed. Changes here
                // should keep this order.
                CloseConnections ();
                if (components != null)
                        components.Dispose ();
                }
            // Always called, whatever disposing is, so the base control releases its own
            // resources.
            base.Dispose (disposing);
            }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
            {
            // Container for the components that need disposing, here imageList and the tooltip
            // created in the constructor.
            this.components = new System.ComponentModel.Container ();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager (typeof (DefinitionPropertiesControl));
            this.panelSessionDetails = new System.Windows.Forms.Panel ();
            this.panelSourceTarget = new System.Windows.Forms.Panel ();
            this.panelTarget = new System.Windows.Forms.Panel ();
            this.panelTargetConnectionInfo = new System.Windows.Forms.Panel ();
            this.connectionInfoTarget = new Bentley.ECExchangeApplication.Controls.RepositoryConnectionInfoControl ();
            this.splitterSourceTarget = new System.Windows.Forms.Splitter ();
            this.panelSource = new System.Windows.Forms.Panel ();
            this.panelSourceConnectionInfo = new System.Windows.Forms.Panel ();
            this.connectionInfoSource = new Bentley.ECExchangeApplication.Controls.RepositoryConnectionInfoControl ();
            this.splitterDetailsQueries = new System.Windows.Forms.Splitter ();
            this.panelQueries = new System.Windows.Forms.Panel ();
            this.borderedPanel = new Bentley.UI.Controls.WinForms.BorderedPanel ();
            this.label2 = new System.Windows.Forms.Label ();
            this.exOptionsControl = new Bentley.ECExchangeApplication.Controls.ExchangeOptionsControl ();
            this.queryList = new Bentley.ECExchangeApplication.Controls.QueryListControl ();
            this.imageList = new System.Windows.Forms.ImageList (this.components);
            this.panelSessionDetails.SuspendLayout ();
            this.panelSourceTarget.SuspendLayout ();
            this.panelTarget.SuspendLayout ();
            this.panelTargetConnectionInfo.SuspendLayout ();
            this.panelSource.SuspendLayout ();
            this.panelSourceConnectionInfo.SuspendLayout ();
            this.panelQueries.SuspendLayout ();
            this.borderedPanel.SuspendLayout ();
            this.SuspendLayout ();
            // 
            // panelSessionDetails
            // 
            resources.ApplyResources (this.panelSessionDetails, "panelSessionDetails");
            // With docked controls, the one added first takes the remaining space. Changing the
            // order of these three Add calls changes the layout.
            this.panelSessionDetails.Controls.Add (this.panelSourceTarget);
            this.panelSessionDetails.Controls.Add (this.splitterDetailsQueries);
            this.panelSessionDetails.Controls.Add (this.panelQueries);
            this.panelSessionDetails.Name = "panelSessionDetails";
            this.panelSessionDetails.Resize += new System.EventHandler (this.panelSessionDetails_Resize);
            // 
            // panelSourceTarget
            // 
            this.panelSourceTarget.Controls.Add (this.panelTarget);
            // The splitter sits between the target and source panels, so moving it changes the
            // source panel's width. The resize and splitter handlers track that width.
            this.panelSourceTarget.Controls.Add (this.splitterSourceTarget);
            this.panelSourceTarget.Controls.Add (this.panelSource);
            resources.ApplyResources (this.panelSourceTarget, "panelSourceTarget");
            this.panelSourceTarget.Name = "panelSourceTarget";
            // 
            // panelTarget
            // 
            this.panelTarget.Controls.Add (this.panelTargetConnectionInfo);
            resources.ApplyResources (this.panelTarget, "panelTarget");
            this.panelTarget.Name = "panelTarget";
            // 
            // panelTargetConnectionInfo
            // 
            this.panelTargetConnectionInfo.Controls.Add (this.connectionInfoTarget);
            resources.ApplyResources (this.panelTargetConnectionInfo, "panelTargetConnectionInfo");
            this.panelTargetConnectionInfo.Name = "panelTargetConnectionInfo";
            // 
            // connectionInfoTarget
            // 
            this.connectionInfoTarget.AllowedECPluginIDs = ((System.Collections.Generic.List<string>) (resources.GetObject ("connectionInfoTarget.AllowedECPluginIDs")));
            this.connectionInfoTarget.Create = false;
            resources.ApplyResources (this.connectionInfoTarget, "connectionInfoTarget");
            this.connectionInfoTarget.ECSession = null;
            this.connectionInfoTarget.Name = "connectionInfoTarget";
            this.connectionInfoTarget.ReadOnly = false;
            this.connectionInfoTarget.RepositoryConnectionInfo = null;
            this.connectionInfoTarget.RoleLabel = Bentley.ECExchangeApplication.Controls.LocalizedStrings.TargetTargetConnectionInfoRoleLabel;
            // Plugin changes on the target panel rebuild the source panel's allowed IDs. Info
            // updates from both panels go to one shared handler.
            this.connectionInfoTarget.ECPluginChanged += new System.EventHandler (this.connectionInfoTarget_ECPluginChanged);
            this.connectionInfoTarget.RepositoryConnectionInfoUpdated += new System.EventHandler (this.connectionInfoSourceTarget_ConnectionInfoUpdated);
            // 
            // splitterSourceTarget
            // 
            this.splitterSourceTarget.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources (this.splitterSourceTarget, "splitterSourceTarget");
            this.splitterSourceTarget.Name = "splitterSourceTarget";
            this.splitterSourceTarget.TabStop = false;
            // Double-click centres the split; SplitterMoved stores the new ratio used by
            // panelSessionDetails_Resize.
            this.splitterSourceTarget.DoubleClick += new System.EventHandler (this.splitterSourceTarget_DoubleClick);
            this.splitterSourceTarget.SplitterMoved += new System.Windows.Forms.SplitterEventHandler (this.splitterSourceTarget_SplitterMoved);
            // 
            // panelSource
            // 
            this.panelSource.Controls.Add (this.panelSourceConnectionInfo);
            resources.ApplyResources (this.panelSource, "panelSource");
            this.panelSource.Name = "panelSource";
            // 
            // panelSourceConnectionInfo
            // 
            this.panelSourceConnectionInfo.Controls.Add (this.connectionInfoSource);
            resources.ApplyResources (this.panelSourceConnectionInfo, "panelSourceConnectionInfo");
            this.panelSourceConnectionInfo.Name = "panelSourceConnectionInfo";
            // 
            // connectionInfoSource
            // 
            this.connectionInfoSource.AllowedECPluginIDs = ((System.Collections.Generic.List<string>) (resources.GetObject ("connectionInfoSource.AllowedECPluginIDs")));
            this.connectionInfoSource.Create = false;
            resources.ApplyResources (this.connectionInfoSource, "connectionInfoSource");
            this.connectionInfoSource.ECSession = null;
            this.connectionInfoSource.Name = "connectionInfoSource";
            this.connectionInfoSource.ReadOnly = false;
            this.connectionInfoSource.RepositoryConnectionInfo = null;
            this.connectionInfoSource.RoleLabel = Bentley.ECExchangeApplication.Controls.LocalizedStrings.SourceConnectionInfoLabel;
            // Wired like the target panel, with its own ECPluginChanged handler that also updates
            // the query list's plugin ID.
            this.connectionInfoSource.ECPluginChanged += new System.EventHandler (this.connectionInfoSource_ECPluginChanged);
            this.connectionInfoSource.RepositoryConnectionInfoUpdated += new System.EventHandler (this.connectionInfoSourceTarget_ConnectionInfoUpdated);
            // 
            // splitterDetailsQueries
            // 
            this.splitterDetailsQueries.BackColor = System.Drawing.SystemColors.Control;
            resources.ApplyResources (this.splitterDetailsQueries, "splitterDetailsQueries");
            this.splitterDetailsQueries.Name = "splitterDetailsQueries";
            this.splitterDetailsQueries.TabStop = false;
            // 
            // panelQueries
            // 
            resources.ApplyResources (this.panelQueries, "panelQueries");
            this.panelQueries.Controls.Add (this.borderedPanel);
            this.panelQueries.Name = "panelQueries";
            // 
            // borderedPanel
            // 
            this.borderedPanel.BorderBottomColor = System.Drawing.Color.FromArgb (((int) (((byte) (127)))), ((int) (((byte) (157)))), ((int) (((byte) (185)))));
            this.borderedPanel.BorderBottomWidth = ((uint) (1u));
            this.borderedPanel.BorderLeftColor = System.Drawing.Color.FromArgb (((int) (((byte) (127)))), ((int) (((byte) (157)))), ((int) (((byte) (185)))));
            this.borderedPanel.BorderLeftWidth = ((uint) (1u));
            this.borderedPanel.BorderRightColor = System.Drawing.Color.FromArgb (((int) (((byte) (127)))), ((int) (((byte) (157)))), ((int) (((byte) (185)))));
            this.borderedPanel.BorderRightWidth = ((uint) (1u));
            this.borderedPanel.BorderTopColor = System.Drawing.Color.FromArgb (((int) (((byte) (127)))), ((int) (((byte) (157)))), ((int) (((byte) (185)))));
            this.borderedPanel.BorderTopWidth = ((uint) (1u));
            this.borderedPanel.Controls.Add (this.label2);
            this.borderedPanel.Controls.Add (this.exOptionsControl);
            this.borderedPanel.Controls.Add (this.queryList);
            resources.ApplyResources (this.borderedPanel, "borderedPanel");
            this.borderedPanel.Name = "borderedPanel";
            // 
            // label2
            // 
            resources.ApplyResources (this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // exOptionsControl
            // 
            resources.ApplyResources (this.exOptionsControl, "exOptionsControl");
            this.exOptionsControl.Definition = null;
            this.exOptionsControl.Name = "exOptionsControl";
            // OptionsUpdated is raised for user edits; ResourceOptionsUpdated for changes driven
            // by policies, which also show the tooltip.
            this.exOptionsControl.OptionsUpdated += new System.EventHandler (this.exOptionsControl_OptionsUpdated);
            this.exOptionsControl.ResourceOptionsUpdated += new System.EventHandler (this.exOptionsControl_ResourceOptionsUpdated);
            // 
            // queryList
            // 
            resources.ApplyResources (this.queryList, "queryList");
            this.queryList.Connection = null;
            this.queryList.ECPluginID = "";
            this.queryList.Name = "queryList";
            this.queryList.Queries = null;
            // Query edits take the same RaiseUpdated path as connection and option changes.
            this.queryList.QueriesUpdated += new System.EventHandler (this.definitionUpdated);
            // Lets the query list get a source connection only when it needs one, instead of
            // opening one whenever a definition is assigned.
            this.queryList.NeedsConnection += new System.EventHandler (this.queryList_NeedsConnection);
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer) (resources.GetObject ("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Magenta;
            this.imageList.Images.SetKeyName (0, "Bitmap.bmp");
            // 
            // DefinitionPropertiesControl
            // 
            resources.ApplyResources (this, "$this");
            // Children scale with the font, so sizes saved by SaveLayout can differ between
            // systems with different font settings.
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add (this.panelSessionDetails);
            this.Name = "DefinitionPropertiesControl";
            this.panelSessionDetails.ResumeLayout (false);
            this.panelSourceTarget.ResumeLayout (false);
            this.panelTarget.ResumeLayout (false);
            this.panelTargetConnectionInfo.ResumeLayout (false);
            this.panelSource.ResumeLayout (false);
            this.panelSourceConnectionInfo.ResumeLayout (false);
            this.panelQueries.ResumeLayout (false);
            this.borderedPanel.ResumeLayout (false);
            // Only borderedPanel gets an immediate layout pass after its child controls are added.
            this.borderedPanel.PerformLayout ();
            this.ResumeLayout (false);
            }
        #endregion

        #endregion

        }
    }
