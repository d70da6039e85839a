/*
 * Shows two-sided differences as a lazily built WinForms tree, with toolbar and context-menu
 * commands for checking items and expanding branches. RefreshTree picks a DiffTreeBuilder for the
 * navigation mode and asks it to build the DiffNode tree. It then adds TreeNodes for the roots;
 * each parent gets an empty placeholder child, which BeforeExpand swaps for real nodes. Tree nodes
 * for DiffNodes with differences are registered in a NodeMap keyed by DiffNode ID, so status
 * events from the builder can restyle them. The show-only-different filter prunes or re-inserts
 * nodes in place, and long operations are bracketed by RaiseProcessStarted and
 * RaiseProcessFinished.
 */
using System;
using System.Windows.Forms;

using Bentley.Globalization;
using System.Collections.Generic;
using Bentley.ECObjects.Instance;
using System.Drawing;
using Bentley.ECExchange.Differencing;


namespace Bentley.ECExchangeApplication.Controls.Differencing
{
	internal class DiffTreeControl : System.Windows.Forms.UserControl
	{
		#region Private Variables

		// Caching the nodes that show up the differeces
		private NodeMap _nodeMap = new NodeMap();
		/// <summary>
		/// A batch expand over more descendants than this asks the user to confirm, and only then
		/// is wrapped in BeginUpdate/EndUpdate.
		/// </summary>
		private const int iMaxChildNodesCountWithoutWarning = 10000;
		/// <summary>
		/// PopulateTreeNodes reports progress after every 1001 nodes; BeforeExpand shows a wait
		/// cursor and raises ProcessStarted when a node has more children than this.
		/// </summary>
		private const int iMaxChildNodesCountWithoutShowingProgress = 1000;
		/// <summary>
		/// Replaced on every RefreshTree through CreateTreeBuilder; null until the first tree with
		/// data is built, which the check-related members guard against.
		/// </summary>
		internal DiffTreeBuilder _builder;
		private FontList _fonts;
		private DiffManager _manager;
		/// <summary>
		/// Delegates are kept in fields so the same instances can be unsubscribed from the previous
		/// builder when a new one is created.
		/// </summary>
		private EventHandler<DiffTreeEventArgs> _onNodesStatusUpdated;
		private EventHandler _onHasCheckedKeysChanged;
		private bool _showOnlyDifferences;
		/// <summary>
		/// While true, BeforeExpand only swaps the image and leaves placeholder children
		/// unpopulated.
		/// </summary>
		private bool _suspendBeforeExpandNodesPrepopulation;
		/// <summary>
		/// Created in BeforeExpand for large nodes and disposed in AfterExpand, so the wait cursor
		/// spans the whole expansion.
		/// </summary>
		private WaitCursor _cursorSaver;
		private DelayedOperation _hideToolTip;
		/// <summary>
		/// True during expand-all or expand-subtree; it suppresses per-level progress in
		/// PopulateTreeNodes and the per-node ProcessStarted/ProcessFinished in the expand
		/// handlers.
		/// </summary>
		private bool _batchExpandOperationInProcess;
		/// <summary>
		/// Set only when BeforeExpand raised ProcessStarted, so AfterExpand raises exactly one
		/// matching ProcessFinished.
		/// </summary>
		private bool _expandingNodes;
		/// <summary>
		/// True only while UpdateStatus writes a checkbox, letting BeforeCheck accept the change
		/// instead of cancelling it.
		/// </summary>
		private bool _updatedFromDiffTree;		
		private System.ComponentModel.IContainer components;
		private Bentley.UI.Controls.WinForms.BorderedPanel toolbarBorder;
		private System.Windows.Forms.ToolStrip toolStripFilter;
		private System.Windows.Forms.ToolStripLabel tsLabelView;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
		private System.Windows.Forms.ToolStripLabel tsLabelShow;
		private System.Windows.Forms.ToolStripSeparator tsSeparator2;
		private System.Windows.Forms.ToolStripButton tsbCheckAll;
		private System.Windows.Forms.ToolStripButton tsbUncheckAll;
		private System.Windows.Forms.ToolStripComboBox tscbMode;
		private TreeViewEx treeView;
		private System.Windows.Forms.ContextMenuStrip cmCommon;
		private System.Windows.Forms.ToolStripMenuItem miCheckAll;
		private System.Windows.Forms.ToolStripMenuItem miUncheckAll;
		private System.Windows.Forms.ContextMenuStrip cmNode;
		private System.Windows.Forms.ToolStripMenuItem miCheckSubnodes;
		private System.Windows.Forms.ToolStripMenuItem miUncheckSubnodes;
		private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
		private System.Windows.Forms.ToolStripMenuItem miCheckSubTree;
		private System.Windows.Forms.ToolStripMenuItem miUncheckSubTree;
		private System.Windows.Forms.ToolStripComboBox tscbShow;
		private System.Windows.Forms.ToolTip toolTip;
		private System.Windows.Forms.ToolStripMenuItem cmiExpandAll;
		private System.Windows.Forms.ToolStripMenuItem cmiCollapseAll;
		private System.Windows.Forms.ToolStripSeparator toolStripSeparator2;
		private System.Windows.Forms.ToolStripButton tsbExpandAll;
		private System.Windows.Forms.ToolStripButton tsbCollapseAll;
		private System.Windows.Forms.ToolStripSeparator cmiSeparator;
		private System.Windows.Forms.ToolStripMenuItem miExpandSubTree;
		#endregion

		#region Constructor
		public DiffTreeControl()
		{
			InitializeComponent();
			_onNodesStatusUpdated = new EventHandler<DiffTreeEventArgs>(OnNodesStatusUpdated);
			_onHasCheckedKeysChanged = new EventHandler(OnHasCheckedKeysChanged);			
			_hideToolTip = new DelayedOperation(HideToolTip);
			this.toolTip.ShowAlways = true;
			_fonts = new FontList(treeView.Font);
            // If this changes the combo index, its handler runs RefreshTree; with no DiffManager
            // yet, that clears the tree and returns early.
            this.Mode = DiffNavigationMode.Groups;
			this.tscbShow.SelectedIndex = 0;
			this.UpdateControlsState();
			// Raises SelectedNodeChanged once, with null event args.
			treeView_AfterSelect(this, null);			
		}
		#endregion

		#region Public Variables
		public DiffNode SelectedNode
		{
			get
			{
				if (this.treeView.SelectedNode == null)
					return null;
				return ((DiffNode)this.treeView.SelectedNode.Tag);
			}
		}
		public DiffNavigationMode Mode
		{
            get { return (DiffNavigationMode)tscbMode.SelectedIndex; }
			set
			{
				if (Mode != value)
				{
					// _manager is dereferenced here, so requesting Hierarchy needs a DiffManager
					// to be set.
					if (value == DiffNavigationMode.Hierarchy && _manager.DataSource != null &&
						_manager.DataSource is DataSource.ObjectSets)
						throw new Exception(LocalizedStrings.CannotTurnHierarcicalNavigationMode);

					// Changing the index fires tscbMode_SelectedIndexChanged, which rebuilds the
					// whole tree and raises NavigationModeChanged.
					this.tscbMode.SelectedIndex = (int)value;
				}
			}
		}

		public bool ShowOnlyDifferent
		{
			get { return _showOnlyDifferences; }
			set
			{
				if (this.ShowOnlyDifferent != value)
				{
					// The index is set before the field, so the SelectedIndexChanged handler sees
					// the change and filters.
					this.tscbShow.SelectedIndex = value ? 1 : 0;
					_showOnlyDifferences = value;
				}
			}
		}

		/// <summary>
		/// This property determines whether the user should be allowed to change the navigation mode
		/// </summary>
		public bool CanShowHierarchy
		{
			get 
			{
				return (this._manager != null && this._manager.DataSource != null &&
						!(this._manager.DataSource is DataSource.ObjectSets));
			}
		}

		public bool EnableCheckBoxes
		{
			get { return this.treeView.CheckBoxes; }
			// Only the toolbar buttons follow this setting; the context-menu check items are
			// enabled elsewhere.
			set
			{
				this.treeView.CheckBoxes = value;
				this.tsbCheckAll.Enabled = value;
				this.tsbUncheckAll.Enabled = value;
				this.tsSeparator2.Enabled = value;
			}
		}
		
		public DiffManager DiffManager
		{
			get { return _manager; }
			set
			{
				// Assigning a manager does not rebuild the tree; RefreshTree must be called
				// afterwards.
				_manager = value;
				if (_manager != null)
					this.treeView.ImageList = _manager.ImageProvider.ImageList;
			}
		}
		#endregion

		#region Public Interface	
		/// <summary>
		/// Clears the tree and NodeMap before anything else, so a failure below leaves an empty
		/// tree rather than stale nodes. Errors are shown in a message box and not rethrown.
		/// </summary>
		public void RefreshTree()
		{			
			using (new WaitCursor())
			{
				this.treeView.Nodes.Clear();
				this._nodeMap.Clear();				
				UpdateControlsState();
			}

			if (_manager == null || _manager.DataSource == null)
			{
				this.miUncheckAll.Enabled = this.tsbUncheckAll.Enabled = this.miCheckAll.Enabled = this.tsbCheckAll.Enabled = false;
				return;
			}

			try
			{
				// Data sources that cannot show a hierarchy are forced back to Groups mode before
				// the builder is chosen from Mode.
				if (!this.CanShowHierarchy)
				{
					this.Mode = DiffNavigationMode.Groups;
				}

				Cursor save = Cursor.Current;
				Cursor.Current = Cursors.WaitCursor;
				try
				{
					RaiseProcessStarted();
					// The whole diff tree is built before BeginUpdate, so its progress events fire
					// while the tree view still repaints.
					PopulateDiffTree();
					this.treeView.BeginUpdate();
					PopulateTreeNodes(this.treeView.Nodes, this._builder.RootNodes);
				}
				finally
				{
					// Making sure none of visible nodes is shifted as a result of expanding-collapsing
					if (treeView.Nodes.Count > 0)
					{
						this._suspendBeforeExpandNodesPrepopulation = true;
						this.treeView.Nodes[0].Expand();
						this.treeView.Nodes[0].Collapse();
						this._suspendBeforeExpandNodesPrepopulation = false;
					}
					this.treeView.EndUpdate();
					RaiseProcessFinished();
					Cursor.Current = save;
				}				
				// Controls and listeners are updated only after the finally block has re-enabled
				// the tree.
				UpdateControlsState();
				RaiseHasCheckedNodesChanged();
				RaiseSelectedNodeChanged();
			}
			catch (Exception e)
			{
				UIHelper.ShowError(e.Message);
			}
		}

		public List<ECKey> GetCheckedECKeys()
		{
			// An empty list rather than null when no tree has been built yet.
			if (this._builder == null)
				return new List<ECKey>();
			return this._builder.GetCheckedKeys();
		}

		public bool HasCheckedNodes
		{
			get
			{
				if (this._builder == null)
					return false;
				return this._builder.HasCheckedNodes;
			}
		}
		#endregion

		#region Expanding-Collapsing

		/// <summary>
		/// Checks all root branches against the warning limit first; a No answer cancels the
		/// expansion and leaves the tree as it was.
		/// </summary>
		void ExpandAllNodes()
		{
			bool showProgress;
			if (this.CheckChildrenCount(out showProgress))
			{
				WaitCursor waitCursor = new WaitCursor();
				try
				{
					_batchExpandOperationInProcess = true;
					RaiseProcessStarted();
					if (showProgress)
						treeView.BeginUpdate();
					RaiseExpandingInProgress(10);
					// Each expansion goes through BeforeExpand, which fills in placeholder
					// children as it goes.
					this.treeView.ExpandAll();
				}
				finally
				{
					_batchExpandOperationInProcess = false;
					RaiseExpandingInProgress(90);
					if (showProgress)
						treeView.EndUpdate();
					RaiseProcessFinished();
					waitCursor.Dispose();
				}
			}
		}

		/// <summary>
		/// Same sequence as ExpandAllNodes, limited to the descendants of one node.
		/// </summary>
		void ExpandSubTree(TreeNode node)
		{
			bool showProgress;
			if (this.CheckChildrenCount(node, out showProgress))
			{
				WaitCursor waitCursor = new WaitCursor();
				try
				{
					_batchExpandOperationInProcess = true;
					RaiseProcessStarted();
					if (showProgress)
						treeView.BeginUpdate();
					RaiseExpandingInProgress(10);
					ExpandAllSubNodes(node);
				}
				finally
				{
					RaiseExpandingInProgress(90);
					if (showProgress)
						treeView.EndUpdate();
					RaiseProcessFinished();
					_batchExpandOperationInProcess = false;
					waitCursor.Dispose();
				}
			}
		}

		/// <summary>
		/// Depth-first recursion: Expand fires BeforeExpand, which swaps the placeholder for real
		/// nodes, so the loop below already sees the real children.
		/// </summary>
		static void ExpandAllSubNodes(TreeNode node)
		{
			node.Expand();
			foreach (TreeNode subNode in node.Nodes)
				ExpandAllSubNodes(subNode);
		}
		
		void CollapseAllNodes()
		{
			this.treeView.CollapseAll();
		}
		#endregion

		#region Common stuff

		/// <summary>
		/// Counts the node's descendants with the current filter applied, then hands the count to
		/// the warning check.
		/// </summary>
		bool CheckChildrenCount(TreeNode tn, out bool maxCountExceeded)
		{
			DiffNode diffNode = (DiffNode)tn.Tag;
			return MakeNodesCountWarning(diffNode.GetAllChildrenCount(ShowOnlyDifferent), out maxCountExceeded);
		}

		/// <summary>
		/// Sums the descendant counts of every root node under the current filter.
		/// </summary>
		bool CheckChildrenCount(out bool maxCountExceeded)
		{
			int count = 0;
			foreach (TreeNode tn in this.treeView.Nodes)
			{
				count += ((DiffNode)tn.Tag).GetAllChildrenCount(ShowOnlyDifferent);
			}

			return MakeNodesCountWarning(count, out maxCountExceeded);
		}

		/// <summary>
		/// Returns false only if the count exceeds the limit and the user answers No. For example,
		/// 12000 asks the question and, on Yes, returns true with maxCountExceeded true; 500
		/// returns true with it false.
		/// </summary>
		static bool MakeNodesCountWarning(int count, out bool maxCountExceeded)
		{
			maxCountExceeded = false;

			if (count > iMaxChildNodesCountWithoutWarning)
			{
				maxCountExceeded = true;
				if (UIHelper.ShowQuestion(String.Format(System.Globalization.CultureInfo.InvariantCulture, LocalizedStrings.ThereAreAbout0ChildNodesAreYouSure, count)) ==
					System.Windows.Forms.DialogResult.No)
					return false;
			}
			return true;
		}
		
		void PrepareNodeContextMenu(TreeNode treeNode)
		{
			DiffNode diffNode = (DiffNode)treeNode.Tag;
			// The four check items are enabled together, and only when the node's status includes
			// the NoBranchChanged flag; expand-subtree needs at least one child tree node.
			this.miCheckSubnodes.Enabled = (diffNode.Status & DiffNodeStatus.NoBranchChanged) > 0;
			this.miUncheckSubnodes.Enabled = this.miCheckSubnodes.Enabled;
			this.miCheckSubTree.Enabled = this.miCheckSubnodes.Enabled;
			this.miUncheckSubTree.Enabled = this.miCheckSubTree.Enabled;
			this.miExpandSubTree.Enabled = treeNode.Nodes.Count > 0;
		}

		/// <summary>
		/// Unhooks the old builder first, so its later events no longer restyle this control's
		/// nodes.
		/// </summary>
		void CreateTreeBuilder()
		{
			if (this._builder != null)
			{
				this._builder.NodesStateUpdated -= this._onNodesStatusUpdated;
				this._builder.HasCheckedKeysChanged -= this._onHasCheckedKeysChanged;
			}
			this._builder = this.Mode == DiffNavigationMode.Hierarchy ?
				new HierarchyDiffTreeBuilder(_manager) as DiffTreeBuilder : new GoupsDiffTreeBuilder(_manager);
			this._builder.NodesStateUpdated += this._onNodesStatusUpdated;
			this._builder.HasCheckedKeysChanged += this._onHasCheckedKeysChanged;
		}

		/// <summary>
		/// Builds the children of every root DiffNode up front. Progress is reported at 0 and then
		/// after every 2001 roots; with 5000 roots that gives 40 and 80.
		/// </summary>
		void PopulateDiffTree()
		{
			CreateTreeBuilder();
			RaiseDiffTreeCreationInProgress(0);
			int curIndex = 0;
			int tmp = 0;
			foreach(DiffNode diffNode in this._builder.RootNodes)
			{
				this._builder.PopulateChildNodes(diffNode, -1);
				tmp++;
				curIndex++;
				if (tmp > 2000)
				{
					tmp = 0;
					RaiseDiffTreeCreationInProgress(
						(int)(((double)curIndex / (double)this._builder.RootNodes.Count) * 100.0));
				}				
			}
		}

		/// <summary>
		/// Skips nodes without differences while filtering. Only nodes with differences are
		/// registered in NodeMap; NodeMap.Add throws if the same DiffNode ID is added twice.
		/// </summary>
		void PopulateTreeNodes(TreeNodeCollection treeNodes, DiffNodeCollection diffNodes)
		{
			int curIndex = 0;
			int tmp = 0;

			if (!this._batchExpandOperationInProcess)
				RaisePopulatingTreeNodesInProgress(0);

			foreach (DiffNode diffNode in diffNodes)
			{
				if (!this.ShowOnlyDifferent || diffNode.HasDifferences)
				{
					TreeNode tn = this.CreateNode(diffNode);
					treeNodes.Add(tn);
					if (diffNode.HasDifferences)
						this._nodeMap.Add(tn);
				}

				curIndex++;
				tmp++;
				if (tmp > iMaxChildNodesCountWithoutShowingProgress && !this._batchExpandOperationInProcess)
				{
					tmp = 0;
					RaisePopulatingTreeNodesInProgress(
						(int)(((double)curIndex / (double)diffNodes.Count) * 100.0));
				}
			}
		}
		/// <summary>
		/// A node with children gets one empty-text placeholder child, so the expand glyph shows
		/// before any real children exist.
		/// </summary>
		TreeNodeEx CreateNode(DiffNode diffNode)
		{
			TreeNodeEx treeNode = new TreeNodeEx(diffNode.Text);
			treeNode.Tag = diffNode;
			UpdateStatus(treeNode);

			if (diffNode.HasChildren)
				treeNode.Nodes.Add("");
			return treeNode;
		}

		/// <summary>
		/// Copies colours, font, image and checkbox state from the DiffNode. Setting Checked fires
		/// BeforeCheck, which the flag tells to let the change through.
		/// </summary>
		void UpdateStatus(TreeNodeEx node)
		{
			_updatedFromDiffTree = true; // this prevents an event handler from flipping the flag

			DiffNode diffNode = (DiffNode)node.Tag;
			TextStyle textStyle = TextStyle.Get(diffNode.Status);
			node.ForeColor = textStyle.ForeColor;
			node.BackColor = textStyle.BackColor;
			node.NodeFont = _fonts.GetFont(textStyle.FontStyle);
			node.ImageIndex = node.IsExpanded ? 
				diffNode.ExpandedImageIndex : diffNode.CollapsedImageIndex;
			node.SelectedImageIndex = node.ImageIndex;
			// Visible but disabled checkboxes are the case where BeforeCheck shows the policy
			// tooltip.
			node.CheckboxVisible = diffNode.IsCheckable ||
				(diffNode.HasBackedKeys && !diffNode.IsEqual);
			node.CheckboxEnabled = diffNode.IsCheckable;
			node.Checked = diffNode.IsChecked;

			_updatedFromDiffTree = false; 
		}

		void OnHasCheckedKeysChanged(object sender, EventArgs args)
		{
			this.EnableDisableUncheckAllOption();
			RaiseHasCheckedNodesChanged();
		}
		/// <summary>
		/// DiffNodes with no entry in NodeMap are skipped, including those never registered or
		/// already removed.
		/// </summary>
		void OnNodesStatusUpdated(object sender, DiffTreeEventArgs args)
		{
			foreach(DiffNode diffNode in args.Nodes)
			{
				TreeNode treeNode = this._nodeMap[diffNode];
				if (treeNode != null)
					this.UpdateStatus((TreeNodeEx)treeNode);
			}
		}
		/// <summary>
		/// Recomputes every toolbar and menu enablement from the manager, the builder and the root
		/// nodes; RaiseProcessFinished relies on this to undo RaiseProcessStarted.
		/// </summary>
		void UpdateControlsState()
		{
			this.tscbMode.Enabled = this.CanShowHierarchy;
			this.tscbShow.Enabled = this._manager != null && this._manager.DataSource != null;
			this.miUncheckAll.Enabled = this.tsbUncheckAll.Enabled = this.HasCheckedNodes;
			EnableDisableCheckAllOption();
			this.tsbExpandAll.Enabled = treeView.Nodes.Count > 0;
			this.tsbCollapseAll.Enabled = this.tsbExpandAll.Enabled;
		}

		/// <summary>
		/// Called from BeforeExpand when the node still holds its placeholder. The builder is asked
		/// for children only when the DiffNode has none yet, so re-expanding after a filter reuses
		/// them.
		/// </summary>
		void PopulateChildNodes(TreeNode treeNode)
		{
			try
			{
				treeNode.Nodes.Clear();
				DiffNode node = (DiffNode)treeNode.Tag;

				if (node.Nodes.Count == 0)
					this._builder.PopulateChildNodes(node, 1);
				PopulateTreeNodes(treeNode.Nodes, node.Nodes);
			}
			catch (Exception e)
			{
				UIHelper.ShowError(e.Message);
			}
		}

		void EnableDisableCheckAllOption()
		{
			// Only root nodes are examined; Check All is enabled when any root status contains one
			// of the four change flags.
			bool enableCheckAll = false;
			foreach (TreeNode node in this.treeView.Nodes)
			{
				DiffNode diffNode = (DiffNode)node.Tag;
				if ((diffNode.Status & (DiffNodeStatus.ConnectionChanged |
					DiffNodeStatus.LeftOnly | DiffNodeStatus.RightOnly | DiffNodeStatus.PropertyChanged)) > 0)
				{
					enableCheckAll = true;
					break;
				}
			}
			this.miCheckAll.Enabled = this.tsbCheckAll.Enabled = enableCheckAll;
		}

		void EnableDisableUncheckAllOption()
		{
			this.miUncheckAll.Enabled = this.tsbUncheckAll.Enabled = this.HasCheckedNodes;
		}

		void HideToolTip()
		{
			this.toolTip.RemoveAll();
		}

		#endregion
		#region Tree View Events

		/// <summary>
		/// Identifies the placeholder added by CreateNode: exactly one child with empty text.
		/// </summary>
		static bool HasFake(TreeNode node)
		{
			return (node.Nodes.Count == 1 && string.IsNullOrEmpty(node.Nodes[0].Text));
		}
		private void treeView_BeforeExpand(object sender, TreeViewCancelEventArgs e)
		{
			DiffNode diffNode = (DiffNode)e.Node.Tag;
			e.Node.ImageIndex = diffNode.ExpandedImageIndex;
			e.Node.SelectedImageIndex = e.Node.ImageIndex;
			// The image is swapped even when population is suspended; only the child population is
			// skipped.
			if (HasFake(e.Node) && !this._suspendBeforeExpandNodesPrepopulation)
			{
				if (!this._batchExpandOperationInProcess && iMaxChildNodesCountWithoutShowingProgress < diffNode.Nodes.Count)
				{
					this._expandingNodes = true;
					RaiseProcessStarted();
					// Hide time-consuming activity from user
					this._cursorSaver = new WaitCursor();
				}
				PopulateChildNodes(e.Node);
			}
		}

		private void treeView_AfterExpand(object sender, TreeViewEventArgs e)
		{
			// Restore the cursor
			if (this._cursorSaver != null)
			{
				this._cursorSaver.Dispose();
				this._cursorSaver = null;
			}

			if (this._expandingNodes)
			{
				this._expandingNodes = false;
				if (!this._batchExpandOperationInProcess)
					RaiseProcessFinished();
			}
		}

		private void treeView_AfterSelect(object sender, TreeViewEventArgs e)
		{
			RaiseSelectedNodeChanged();
		}

		/// <summary>
		/// Chooses which context menu the next right-click shows, and sets the enable state of the
		/// node menu's items.
		/// </summary>
		private void treeView_BeforeSelect(object sender, TreeViewCancelEventArgs e)
		{
			if (e.Node == null)
				this.treeView.ContextMenuStrip = this.cmCommon;
			else
			{
				this.PrepareNodeContextMenu(e.Node);
				this.treeView.ContextMenuStrip = this.cmNode;
			}
		}

		private void tscbMode_SelectedIndexChanged(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				// The tree is rebuilt before listeners hear of the mode change.
				this.RefreshTree();
				if (this.NavigationModeChanged != null)
					this.NavigationModeChanged(this, EventArgs.Empty);
			}
		}

		private void tscbShow_SelectedIndexChanged(object sender, EventArgs e)
		{
			// Index 1 means show only differences. The comparison makes the handler a no-op when
			// the ShowOnlyDifferent setter has already stored the same value.
			bool onlyDiff = this.tscbShow.SelectedIndex == 1;
			if (this.ShowOnlyDifferent != onlyDiff)
			{
				this.ShowOnlyDifferent = onlyDiff;
				if (this.ShowOnlyDifferent)
					this.FilterOutNodes();
				else
					this.RestoreNodes();
				if (this.FilterChanged != null)
					this.FilterChanged(this, EventArgs.Empty);
			}
		}

		private void treeView_BeforeCheck(object sender, TreeViewCancelEventArgs e)
		{
			TreeNodeEx tn = (TreeNodeEx)e.Node;
			if (!_updatedFromDiffTree) // if it were by perform all, we never got here
			{
				// Clicks from the user never change the checkbox directly; only programmatic
				// writes made inside UpdateStatus are let through.
				e.Cancel = true;	// Restore original state of checkbox
				if (tn.CheckboxVisible && !tn.CheckboxEnabled) // Single checkbox defaults that
				{
					this.toolTip.Active = true;		// For some reason Show doesn't work
					this.toolTip.SetToolTip(this.treeView, 
						String.Format(System.Globalization.CultureInfo.InvariantCulture,
						LocalizedStrings.Item0CannotBeComittedAccordingToPolicyCheck, e.Node.Text));
					// The tooltip is cleared after its own auto-pop delay.
					_hideToolTip.Schedule(this.toolTip.AutoPopDelay);
				}
			}

			((DiffNode)tn.Tag).IsChecked = !e.Node.Checked;
		}


		private void treeView_AfterCollapse(object sender, TreeViewEventArgs e)
		{
			e.Node.ImageIndex = ((DiffNode)e.Node.Tag).CollapsedImageIndex;
			e.Node.SelectedImageIndex = e.Node.ImageIndex;
		}

		private void treeView_MouseDown(object sender, MouseEventArgs e)
		{
			// Changing context menu as per node selection
			if (MouseButtons.Right == e.Button || MouseButtons.Left == e.Button)
			{
				// Is mouse over a node?
				TreeNode node = this.treeView.GetNodeAt(e.Location);
				// Left and right clicks both select the node under the pointer; clicking empty
				// space clears the selection and switches to the common menu.
				this.treeView.SelectedNode = node;
				
				if (node == null)
					this.treeView.ContextMenuStrip = this.cmCommon;
			}
		}

		#endregion

		#region Context menu events

		private void miCheckAll_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.CheckAll();
			}
		}

		private void miUncheckAll_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.UncheckAll();
			}
		}

		private void miCheckSubnodes_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.CheckUncheckSubNodes((DiffNode)this.treeView.SelectedNode.Tag, true, false);
			}
		}

		private void miUncheckSubnodes_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.CheckUncheckSubNodes((DiffNode)this.treeView.SelectedNode.Tag, false, false);
			}
		}

		private void miCheckSubTree_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				// The selected node's own flag is set first; the builder call then handles its
				// descendants, with the last argument true where the sub-node commands pass false.
				DiffNode node = (DiffNode)this.treeView.SelectedNode.Tag;
				node.IsChecked =  true;
				this._builder.CheckUncheckSubNodes((DiffNode)this.treeView.SelectedNode.Tag, true, true);
			}
		}

		private void miUncheckSubTree_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				DiffNode node = (DiffNode)this.treeView.SelectedNode.Tag;
				node.IsChecked = false;
				this._builder.CheckUncheckSubNodes((DiffNode)this.treeView.SelectedNode.Tag, false, true);
			}
		}

		#endregion

		#region Button bar events

		private void tsbCheckAll_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.CheckAll();
			}
		}

		private void tsbUncheckAll_Click(object sender, EventArgs e)
		{
			using (new WaitCursor())
			{
				this._builder.UncheckAll();
			}
		}

		private void ExpandAll_Click(object sender, EventArgs e)
		{
			ExpandAllNodes();
		}

		private void CollapseAll_Click(object sender, EventArgs e)
		{
			CollapseAllNodes();
		}

		private void miExpandSubTree_Click(object sender, EventArgs e)
		{
			ExpandSubTree(this.treeView.SelectedNode);
		}
		#endregion

		private void treeView_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
		{
			// Key value 106 with a selected node expands that node's whole subtree and marks the
			// key handled.
			if (e.KeyValue == 106 && this.treeView.SelectedNode != null)
			{
				ExpandSubTree(this.treeView.SelectedNode);
				e.Handled = true;
			}
		}

		#region Overrides
		protected override void Dispose(bool disposing)
		{
			// The font list is disposed on both the disposing and the finalizer paths.
			_fonts.Dispose();
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DiffTreeControl));
			this.treeView = new TreeViewEx();
			this.toolbarBorder = new Bentley.UI.Controls.WinForms.BorderedPanel();
			this.toolStripFilter = new System.Windows.Forms.ToolStrip();
			this.tsLabelView = new System.Windows.Forms.ToolStripLabel();
			this.tscbMode = new System.Windows.Forms.ToolStripComboBox();
			this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
			this.tsLabelShow = new System.Windows.Forms.ToolStripLabel();
			this.tscbShow = new System.Windows.Forms.ToolStripComboBox();
			this.tsSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.tsbCheckAll = new System.Windows.Forms.ToolStripButton();
			this.tsbUncheckAll = new System.Windows.Forms.ToolStripButton();
			this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
			this.tsbExpandAll = new System.Windows.Forms.ToolStripButton();
			this.tsbCollapseAll = new System.Windows.Forms.ToolStripButton();
			this.cmCommon = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.miCheckAll = new System.Windows.Forms.ToolStripMenuItem();
			this.miUncheckAll = new System.Windows.Forms.ToolStripMenuItem();
			this.cmiExpandAll = new System.Windows.Forms.ToolStripMenuItem();
			this.cmiCollapseAll = new System.Windows.Forms.ToolStripMenuItem();
			this.cmNode = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.miCheckSubnodes = new System.Windows.Forms.ToolStripMenuItem();
			this.miUncheckSubnodes = new System.Windows.Forms.ToolStripMenuItem();
			this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator();
			this.miCheckSubTree = new System.Windows.Forms.ToolStripMenuItem();
			this.miUncheckSubTree = new System.Windows.Forms.ToolStripMenuItem();
			this.cmiSeparator = new System.Windows.Forms.ToolStripSeparator();
			this.miExpandSubTree = new System.Windows.Forms.ToolStripMenuItem();
			this.toolTip = new System.Windows.Forms.ToolTip(this.components);
			this.toolbarBorder.SuspendLayout();
			this.toolStripFilter.SuspendLayout();
			this.cmCommon.SuspendLayout();
			this.cmNode.SuspendLayout();
			this.SuspendLayout();
			// 
			// treeView
			// 
			resources.ApplyResources(this.treeView, "treeView");
			this.treeView.FullRowSelect = true;
			this.treeView.HideSelection = false;
			this.treeView.Name = "treeView";
			this.treeView.AfterCollapse += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterCollapse);
			this.treeView.BeforeExpand += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeView_BeforeExpand);
			this.treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterSelect);
			this.treeView.MouseDown += new System.Windows.Forms.MouseEventHandler(this.treeView_MouseDown);
			this.treeView.BeforeCheck += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeView_BeforeCheck);
			this.treeView.BeforeSelect += new System.Windows.Forms.TreeViewCancelEventHandler(this.treeView_BeforeSelect);
			this.treeView.KeyDown += new System.Windows.Forms.KeyEventHandler(this.treeView_KeyDown);
			this.treeView.AfterExpand += new System.Windows.Forms.TreeViewEventHandler(this.treeView_AfterExpand);
			// 
			// toolbarBorder
			// 
			this.toolbarBorder.BorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
			this.toolbarBorder.BorderBottomWidth = 1U;
			this.toolbarBorder.BorderLeftColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
			this.toolbarBorder.BorderLeftWidth = 1U;
			this.toolbarBorder.BorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
			this.toolbarBorder.BorderRightWidth = 1U;
			this.toolbarBorder.BorderTopColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
			this.toolbarBorder.BorderTopWidth = 1U;
			this.toolbarBorder.Controls.Add(this.toolStripFilter);
			resources.ApplyResources(this.toolbarBorder, "toolbarBorder");
			this.toolbarBorder.Name = "toolbarBorder";
			// 
			// toolStripFilter
			// 
			resources.ApplyResources(this.toolStripFilter, "toolStripFilter");
			this.toolStripFilter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
			this.toolStripFilter.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsLabelView,
            this.tscbMode,
            this.toolStripSeparator1,
            this.tsLabelShow,
            this.tscbShow,
            this.tsSeparator2,
            this.tsbCheckAll,
            this.tsbUncheckAll,
            this.toolStripSeparator2,
            this.tsbExpandAll,
            this.tsbCollapseAll});
			this.toolStripFilter.Name = "toolStripFilter";
			this.toolStripFilter.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
			this.toolStripFilter.TabStop = true;
			// 
			// tsLabelView
			// 
			this.tsLabelView.Name = "tsLabelView";
			resources.ApplyResources(this.tsLabelView, "tsLabelView");
			// 
			// tscbMode
			// 
			this.tscbMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.tscbMode.Items.AddRange(new object[] {
            resources.GetString("tscbMode.Items"),
            resources.GetString("tscbMode.Items1")});
			this.tscbMode.Name = "tscbMode";
			resources.ApplyResources(this.tscbMode, "tscbMode");
			this.tscbMode.SelectedIndexChanged += new System.EventHandler(this.tscbMode_SelectedIndexChanged);
			// 
			// toolStripSeparator1
			// 
			this.toolStripSeparator1.Name = "toolStripSeparator1";
			resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
			// 
			// tsLabelShow
			// 
			this.tsLabelShow.Name = "tsLabelShow";
			resources.ApplyResources(this.tsLabelShow, "tsLabelShow");
			// 
			// tscbShow
			// 
			this.tscbShow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.tscbShow.Items.AddRange(new object[] {
            resources.GetString("tscbShow.Items"),
            resources.GetString("tscbShow.Items1")});
			this.tscbShow.Name = "tscbShow";
			resources.ApplyResources(this.tscbShow, "tscbShow");
			this.tscbShow.SelectedIndexChanged += new System.EventHandler(this.tscbShow_SelectedIndexChanged);
			// 
			// tsSeparator2
			// 
			this.tsSeparator2.Name = "tsSeparator2";
			resources.ApplyResources(this.tsSeparator2, "tsSeparator2");
			// 
			// tsbCheckAll
			// 
			this.tsbCheckAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			resources.ApplyResources(this.tsbCheckAll, "tsbCheckAll");
			this.tsbCheckAll.Name = "tsbCheckAll";
			this.tsbCheckAll.Click += new System.EventHandler(this.tsbCheckAll_Click);
			// 
			// tsbUncheckAll
			// 
			this.tsbUncheckAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			resources.ApplyResources(this.tsbUncheckAll, "tsbUncheckAll");
			this.tsbUncheckAll.Name = "tsbUncheckAll";
			this.tsbUncheckAll.Click += new System.EventHandler(this.tsbUncheckAll_Click);
			// 
			// toolStripSeparator2
			// 
			this.toolStripSeparator2.Name = "toolStripSeparator2";
			resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
			// 
			// tsbExpandAll
			// 
			this.tsbExpandAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			resources.ApplyResources(this.tsbExpandAll, "tsbExpandAll");
			this.tsbExpandAll.Name = "tsbExpandAll";
			this.tsbExpandAll.Click += new System.EventHandler(this.ExpandAll_Click);
			// 
			// tsbCollapseAll
			// 
			this.tsbCollapseAll.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
			resources.ApplyResources(this.tsbCollapseAll, "tsbCollapseAll");
			this.tsbCollapseAll.Name = "tsbCollapseAll";
			this.tsbCollapseAll.Click += new System.EventHandler(this.CollapseAll_Click);
			// 
			// cmCommon
			// 
			this.cmCommon.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miCheckAll,
            this.miUncheckAll,
            this.cmiExpandAll,
            this.cmiCollapseAll});
			this.cmCommon.Name = "cmCommon";
			resources.ApplyResources(this.cmCommon, "cmCommon");
			// 
			// miCheckAll
			// 
			resources.ApplyResources(this.miCheckAll, "miCheckAll");
			this.miCheckAll.Name = "miCheckAll";
			this.miCheckAll.Click += new System.EventHandler(this.miCheckAll_Click);
			// 
			// miUncheckAll
			// 
			this.miUncheckAll.Name = "miUncheckAll";
			resources.ApplyResources(this.miUncheckAll, "miUncheckAll");
			this.miUncheckAll.Click += new System.EventHandler(this.miUncheckAll_Click);
			// 
			// cmiExpandAll
			// 
			resources.ApplyResources(this.cmiExpandAll, "cmiExpandAll");
			this.cmiExpandAll.Name = "cmiExpandAll";
			this.cmiExpandAll.Click += new System.EventHandler(this.ExpandAll_Click);
			// 
			// cmiCollapseAll
			// 
			this.cmiCollapseAll.Name = "cmiCollapseAll";
			resources.ApplyResources(this.cmiCollapseAll, "cmiCollapseAll");
			this.cmiCollapseAll.Click += new System.EventHandler(this.CollapseAll_Click);
			// 
			// cmNode
			// 
			this.cmNode.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miCheckSubnodes,
            this.miUncheckSubnodes,
            this.toolStripMenuItem3,
            this.miCheckSubTree,
            this.miUncheckSubTree,
            this.cmiSeparator,
            this.miExpandSubTree});
			this.cmNode.Name = "cmCommon";
			resources.ApplyResources(this.cmNode, "cmNode");
			// 
			// miCheckSubnodes
			// 
			resources.ApplyResources(this.miCheckSubnodes, "miCheckSubnodes");
			this.miCheckSubnodes.Name = "miCheckSubnodes";
			this.miCheckSubnodes.Click += new System.EventHandler(this.miCheckSubnodes_Click);
			// 
			// miUncheckSubnodes
			// 
			this.miUncheckSubnodes.Name = "miUncheckSubnodes";
			resources.ApplyResources(this.miUncheckSubnodes, "miUncheckSubnodes");
			this.miUncheckSubnodes.Click += new System.EventHandler(this.miUncheckSubnodes_Click);
			// 
			// toolStripMenuItem3
			// 
			this.toolStripMenuItem3.Name = "toolStripMenuItem3";
			resources.ApplyResources(this.toolStripMenuItem3, "toolStripMenuItem3");
			// 
			// miCheckSubTree
			// 
			resources.ApplyResources(this.miCheckSubTree, "miCheckSubTree");
			this.miCheckSubTree.Name = "miCheckSubTree";
			this.miCheckSubTree.Click += new System.EventHandler(this.miCheckSubTree_Click);
			// 
			// miUncheckSubTree
			// 
			this.miUncheckSubTree.Name = "miUncheckSubTree";
			resources.ApplyResources(this.miUncheckSubTree, "miUncheckSubTree");
			this.miUncheckSubTree.Click += new System.EventHandler(this.miUncheckSubTree_Click);
			// 
			// cmiSeparator
			// 
			this.cmiSeparator.Name = "cmiSeparator";
			resources.ApplyResources(this.cmiSeparator, "cmiSeparator");
			// 
			// miExpandSubTree
			// 
			resources.ApplyResources(this.miExpandSubTree, "miExpandSubTree");
			this.miExpandSubTree.Name = "miExpandSubTree";
			this.miExpandSubTree.Click += new System.EventHandler(this.miExpandSubTree_Click);
			// 
			// toolTip
			// 
			this.toolTip.Active = false;
			this.toolTip.AutoPopDelay = 5000;
			this.toolTip.InitialDelay = 100;
			this.toolTip.ReshowDelay = 100000;
			this.toolTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info;
			this.toolTip.ToolTipTitle = "Policy Info";
			// 
			// DiffTreeControl
			// 
			resources.ApplyResources(this, "$this");
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.toolbarBorder);
			this.Controls.Add(this.treeView);
			this.DoubleBuffered = true;
			this.Name = "DiffTreeControl";
			this.toolbarBorder.ResumeLayout(false);
			this.toolStripFilter.ResumeLayout(false);
			this.toolStripFilter.PerformLayout();
			this.cmCommon.ResumeLayout(false);
			this.cmNode.ResumeLayout(false);
			this.ResumeLayout(false);
		}
		#endregion

		#region Events

		public event EventHandler NavigationModeChanged;
		public event EventHandler FilterChanged;
		public event EventHandler SelectedNodeChanged;
		public event EventHandler HasCheckedNodesChanged;
		public event EventHandler<ProgressEventArgs> ProcessInProgress; // 0 to 100
		public event EventHandler ProcessStarted;
		public event EventHandler ProcessFinished;

		void RaiseDiffTreeCreationInProgress(int progress)
		{
			if (this.ProcessInProgress != null)
			{
				ProgressEventArgs eventArgs = new ProgressEventArgs(LocalizedStrings.DeterminingDifferences, progress, false);
				this.ProcessInProgress(this, eventArgs);
			}
		}

		void RaiseHasCheckedNodesChanged()
		{
			if (this.HasCheckedNodesChanged != null)
				this.HasCheckedNodesChanged(this, EventArgs.Empty);
		}

		void RaisePopulatingTreeNodesInProgress(int progress)
		{
			if (this.ProcessInProgress != null)
			{
				ProgressEventArgs eventArgs = new ProgressEventArgs(LocalizedStrings.PopulatingTreeNodes, progress, false);
				this.ProcessInProgress(this, eventArgs);
			}
		}
		void RaiseSelectedNodeChanged()
		{
			if (this.SelectedNodeChanged != null)
				this.SelectedNodeChanged(this, EventArgs.Empty);
		}

		void RaiseFilteringInProgress(string status, int progress)
		{
			if (this.ProcessInProgress != null)
			{
				ProgressEventArgs eventArgs = new ProgressEventArgs(status, progress, false);
				this.ProcessInProgress(this, eventArgs);
			}
		}

		void RaiseExpandingInProgress(int progress)
		{
			if (this.ProcessInProgress != null)
			{
				ProgressEventArgs eventArgs = new ProgressEventArgs(LocalizedStrings.ExpandingNodes, progress, false);
				this.ProcessInProgress(this, eventArgs);
			}
		}

		/// <summary>
		/// Disables the check commands, both combos and the tree itself; every caller pairs this
		/// with RaiseProcessFinished, usually in a finally block.
		/// </summary>
		void RaiseProcessStarted()
		{
			this.miCheckAll.Enabled = this.tsbCheckAll.Enabled = this.miUncheckAll.Enabled = this.tsbUncheckAll.Enabled = false;
			this.tscbMode.Enabled = tscbShow.Enabled = false;
			this.treeView.Enabled = false;
			if (this.ProcessStarted != null)
				this.ProcessStarted(this, EventArgs.Empty);
		}

		/// <summary>
		/// Re-enables controls through UpdateControlsState rather than restoring their earlier
		/// state.
		/// </summary>
		void RaiseProcessFinished()
		{
			this.UpdateControlsState();
			this.treeView.Enabled = true;
			if (this.ProcessFinished != null)
				this.ProcessFinished(this, EventArgs.Empty);
		}
		#endregion	

		#region Show Only Different (Filtering-Restoring)
		/// <summary>
		/// First prunes expanded branches off the selection path, then removes unchanged nodes from
		/// what remains, and finally reselects the saved node if it is still in the tree.
		/// </summary>
		void FilterOutNodes()
		{
			WaitCursor waitCursor = new WaitCursor();
			TreeNode saveSelection = this.treeView.SelectedNode;
			try
			{
				RaiseProcessStarted();
				treeView.BeginUpdate();
				RaiseFilteringInProgress(LocalizedStrings.FilterOutUnmodifiedItems, 0);
				this.RemoveNonSelectedNodes();
				RaiseFilteringInProgress(LocalizedStrings.FilterOutUnmodifiedItems, 20);

				this.FilterOutNodes(this.treeView.Nodes);
				RaiseFilteringInProgress(LocalizedStrings.FilterOutUnmodifiedItems, 100);
			}
			finally
			{
				treeView.EndUpdate();
				// A removed node has a null TreeView, so only a surviving selection is restored.
				if (saveSelection != null && saveSelection.TreeView != null)
				{
					this.treeView.SelectedNode = saveSelection;
					this.treeView.SelectedNode.EnsureVisible();
				}
				waitCursor.Dispose();
				RaiseProcessFinished();
			}
			RaiseSelectedNodeChanged();
		}

		void FilterOutNodes(TreeNodeCollection nodes)
		{
			List<TreeNode> nodesToGo = new List<TreeNode>(nodes.Count);
			List<TreeNode> nodesToKeep = new List<TreeNode>(nodes.Count);
			foreach (TreeNode tn in nodes)
			{
				DiffNode diffNode = (DiffNode)tn.Tag;
				if (!diffNode.HasDifferences)
					nodesToGo.Add(tn);
				else
					nodesToKeep.Add(tn);
			}
			// Bulk replace when at least one node goes and five times the removed count exceeds
			// the kept count, otherwise remove them one by one. With 3 to go and 10 to keep, 15 >
			// 10 clears and re-adds; with 1 and 10 it removes one node.
			if (nodesToGo.Count > 0 && (nodesToGo.Count * 5) > nodesToKeep.Count)
			{
				nodes.Clear();
				nodes.AddRange(nodesToKeep.ToArray());
			}
			else
			{
				foreach (TreeNode tn in nodesToGo)
				{
					tn.Remove();
				}
			}
			if (nodes == this.treeView.Nodes)
				RaiseFilteringInProgress(LocalizedStrings.FilterOutUnmodifiedItems, 50);
			// Recursion only visits kept nodes whose children are loaded; placeholders are left
			// for BeforeExpand to fill under the filter.
			foreach (TreeNode tn in nodesToKeep)
			{
				if (tn.Nodes.Count > 0 && !HasFake(tn))
					this.FilterOutNodes(tn.Nodes);
			}
		}


		/// <summary>
		/// Does nothing before a builder exists. It prunes off-path branches the same way as
		/// filtering, then re-inserts the missing nodes from the builder's roots.
		/// </summary>
		void RestoreNodes()
		{
			if (this._builder == null)
				return;
			WaitCursor waitCursor = new WaitCursor();
			try
			{
				RaiseProcessStarted();
				treeView.BeginUpdate();
				RaiseFilteringInProgress(LocalizedStrings.RestoringUnmodifiedItems, 0);
				this.RemoveNonSelectedNodes();
				RaiseFilteringInProgress(LocalizedStrings.RestoringUnmodifiedItems, 20);

				this.RestoreNodes(this._builder.RootNodes, this.treeView.Nodes);
				RaiseFilteringInProgress(LocalizedStrings.RestoringUnmodifiedItems, 100);
			}
			finally
			{
				treeView.EndUpdate();
				if (this.treeView.SelectedNode != null)
					this.treeView.SelectedNode.EnsureVisible();
				RaiseProcessFinished();
				waitCursor.Dispose();
			}
		}

		private void RestoreNodes(DiffNodeCollection diffNodes, TreeNodeCollection treeNodes)
		{
			// Progress is reported only for the top level, scaled to 0 to 80. With 200 roots the
			// granularity is 5, so a report comes every 6 nodes, the first at 80 × 6 / 200 = 2.
			int granularity = diffNodes.Count / 40;
			int curIndex = 0;
			int tmp = 0;
			int curInsertPoint = -1;

			foreach (DiffNode dn in diffNodes)
			{
				// A DiffNode with no tree node in NodeMap is re-created; this is always the case
				// for nodes without differences, which are never registered.
				TreeNode tn = this._nodeMap[dn];
				if (tn == null)
				{
					tn = this.CreateNode(dn);
					// New nodes go right after the last node already seen, which keeps the
					// builder's order among the surviving nodes.
					treeNodes.Insert(curInsertPoint = curInsertPoint + 1, tn);
				}
				else
				{
					curInsertPoint = tn.Index;

					// Children are restored recursively only when the surviving node's children
					// are loaded rather than a placeholder.
					if (!HasFake(tn))
					{
						if ((tn.Nodes.Count > 0 || dn.HasChildren))
							this.RestoreNodes(((DiffNode)tn.Tag).Nodes, tn.Nodes);
					}
				}

				if (treeNodes == this.treeView.Nodes)
				{
					tmp++;
					curIndex++;
					if (tmp > granularity)
					{
						tmp = 0;
						this.RaiseFilteringInProgress(LocalizedStrings.RestoringUnmodifiedItems, 
							(int)(80.0 * ((double)curIndex / (double)diffNodes.Count)));
					}
				}
			}
		}

		/// <summary>
		/// Clears the node and its registered descendants from NodeMap before detaching it, so
		/// status events no longer reach it.
		/// </summary>
		void RemoveBranch(TreeNode node)
		{
			DiffNode diffNode = (DiffNode)node.Tag;
			if (diffNode.HasDifferences)
				this._nodeMap.Remove(diffNode);
			RemoveAllChildNodesFromMap(diffNode);
			node.Remove();
		}

		/// <summary>
		/// Walks the DiffNode tree, not the tree view; it descends only through children that have
		/// differences and carry the NoBranchChanged flag.
		/// </summary>
		void RemoveAllChildNodesFromMap(DiffNode dn)
		{
			foreach (DiffNode child in dn.Nodes)
			{
				if (child.HasDifferences)
				{
					this._nodeMap.Remove(child);
					if ((child.Status & DiffNodeStatus.NoBranchChanged) > 0)
						RemoveAllChildNodesFromMap(child);
				}
			}
		}

		void RemoveNonSelectedNodes()
		{
			// Used as a set of DiffNode IDs on the path from the selected node up to its root; the
			// values stay null.
			Dictionary<string, object> chainMap = new Dictionary<string, object>(10);
			if (this.treeView.SelectedNode != null)
			{
				FillChainMap(chainMap, this.treeView.SelectedNode);
			}
			this.RemoveNonSelectedNodes(this.treeView.Nodes, chainMap);
		}

		/// <summary>
		/// Roots are always kept, and a deeper node only when its parent lies on the selection
		/// path; anything else is removed together with its branch.
		/// </summary>
		void RemoveNonSelectedNodes(TreeNodeCollection nodes, Dictionary<string, object> map)
		{
			TreeNode[] nodesToScan = new TreeNode[nodes.Count];
			// Iterates over a copy, because RemoveBranch detaches nodes from the live collection.
			nodes.CopyTo(nodesToScan, 0);
			foreach (TreeNode tn in nodesToScan)
			{
				DiffNode diffNode = (DiffNode)tn.Tag;
				DiffNode parentNode = tn.Parent != null ? (DiffNode)tn.Parent.Tag : null;
				if (tn.Parent == null || (parentNode != null && map.ContainsKey(parentNode.ID)))
				{
					if (tn.Nodes.Count > 0 && !HasFake(tn))
					{
						this.RemoveNonSelectedNodes(tn.Nodes, map);
						// A node emptied by pruning gets its placeholder back and is collapsed, so
						// it can be populated again lazily.
						if (tn.Nodes.Count == 0 && diffNode.HasChildren)
						{
							tn.Nodes.Add("");
							tn.Collapse();
						}

					}
				}
				else
				{
					RemoveBranch(tn);
				}
			}
		}

		/// <summary>
		/// Adds the node's ID and then each ancestor's; Dictionary.Add throws if the same ID
		/// appears twice on the path.
		/// </summary>
		static void FillChainMap(Dictionary<string, object> map, TreeNode node)
		{
			DiffNode diffNode = (DiffNode)node.Tag;
			map.Add(diffNode.ID, null);
			if (node.Parent != null)
				FillChainMap(map, node.Parent);
		}

		#endregion

		#region Additional Classes

		// Map specifies in which node the difference occur
		private class NodeMap
		{
			/// <summary>
			/// Keyed by DiffNode ID, so lookups work from any DiffNode instance with the same ID.
			/// </summary>
			Dictionary<String, TreeNode> _nodeMap = new Dictionary<String, TreeNode>();

			public void Add(TreeNode node)
			{
				DiffNode dn = (DiffNode)node.Tag;
				_nodeMap.Add(dn.ID, node);
			}
			public void Remove(DiffNode dn)
			{
				this._nodeMap.Remove(dn.ID);
			}
			/// <summary>
			/// Returns null when the ID is not registered, rather than throwing.
			/// </summary>
			public TreeNode this[DiffNode dn]
			{
				get
				{
					TreeNode ret;
					this._nodeMap.TryGetValue(dn.ID, out ret);
					return ret;
				}
			}
			public void Clear()
			{
				this._nodeMap.Clear();
			}

		}
		#endregion
	}
}
