/*
 * Lays out a diff tree beside brief, full and resource-backed details panes, and keeps them in
 * step with the tree's selection, filter and background processing. Selection changes in the tree
 * schedule UpdateDetails through a DelayedOperation rather than calling it directly. DiffManager
 * is passed on to all four child controls.
 */
using System;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal partial class InnerDiffControl : UserControl
        {
        /// <summary>
        /// The resource pane starts collapsed, and only UpdateDetails opens it.
        /// </summary>
        public InnerDiffControl ()
            {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            // set up the delayed update for details
            _updateDetails = new DelayedOperation (new Procedure (UpdateDetails), 150);

            // the resource details are stowed initially
            splitContainerDetails.Panel2Collapsed = true;
            }

        public DiffManager DiffManager
            {
            // The setter keeps all four children in step, so the tree's value stands for all of
            // them.
            get { return diffTree.DiffManager; }
            set
                {
                diffTree.DiffManager = value;
                diffDetails.DiffManager = value;
                briefDetails.DiffManager = value;
                resourceDiff.DiffManager = value;
                }
            }

        public DiffTreeControl DiffTree
            {
            get { return diffTree;}
            }

        public DiffDetailsControl Details
            {
            get { return diffDetails;}
            }

        public BriefDetailsControl BriefDetails
            {
            get { return briefDetails;}
            }

        public void UpdateDetails ()
            {
            briefDetails.SelectedNode = diffTree.SelectedNode;
            diffDetails.SelectedNode = diffTree.SelectedNode;

            // The resource pane opens only for a resource-backed selection; otherwise it collapses
            // and resourceDiff keeps its previous SelectedNode.
            if ((diffTree.SelectedNode == null) ||
                (diffTree.SelectedNode.IsResourceBacked == false))
                {
                splitContainerDetails.Panel2Collapsed = true;
                }
            else
                {
                resourceDiff.SelectedNode = diffTree.SelectedNode;
                splitContainerDetails.Panel2Collapsed = false;
                }
            }

        private void diffTree_SelectedNodeChanged (object sender, EventArgs e)
            {
            // Selection changes update the panes through the delayed operation, not directly in
            // this handler.
            _updateDetails.Schedule ();
            }

        private void diffTree_FilterChanged (object sender, EventArgs e)
            {
            diffDetails.ShowOnlyDifferentObjects = diffTree.ShowOnlyDifferent;
            }

        /// <summary>
        /// Details stay disabled from ProcessStarted until ProcessFinished.
        /// </summary>
        private void diffTree_ProcessStarted (object sender, EventArgs e)
            {
            // do not let the user click in the details when phases could be rebuilt in the background
            if (diffDetails.Enabled)
                diffDetails.Enabled = false;
            }

        private void diffTree_ProcessFinished (object sender, EventArgs e)
            {
            if (!diffDetails.Enabled)
                diffDetails.Enabled = true;
            }
        }
    }
