#pragma warning disable 1591

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    partial class InnerDiffControl
        {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose (bool disposing)
            {
            _updateDetails.Dispose ();

            if (disposing && (components != null))
                {
                components.Dispose ();
                }

            base.Dispose (disposing);
            }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
            {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Bentley.ECExchangeApplication.Controls.Differencing.InnerDiffControl));
            Bentley.ECExchangeApplication.Controls.Differencing.DiffManager diffManager1 = new Bentley.ECExchangeApplication.Controls.Differencing.DiffManager();
            Bentley.ECExchange.Differencing.HashedObjectSet hashedObjectSet1 = new Bentley.ECExchange.Differencing.HashedObjectSet();
            Bentley.ECExchange.Differencing.InstanceHasher instanceHasher1 = new Bentley.ECExchange.Differencing.InstanceHasher();
            Bentley.ECExchange.Differencing.HashedObjectSet hashedObjectSet2 = new Bentley.ECExchange.Differencing.HashedObjectSet();
            Bentley.ECExchange.Differencing.InstanceHasher instanceHasher2 = new Bentley.ECExchange.Differencing.InstanceHasher();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.splitContainerAll = new System.Windows.Forms.SplitContainer();
            this.splitContainerLeft = new System.Windows.Forms.SplitContainer();
            this.diffTree = new Bentley.ECExchangeApplication.Controls.Differencing.DiffTreeControl();
            this.briefDetails = new Bentley.ECExchangeApplication.Controls.Differencing.BriefDetailsControl();
            this.splitContainerDetails = new System.Windows.Forms.SplitContainer();
            this.diffDetails = new Bentley.ECExchangeApplication.Controls.Differencing.DiffDetailsControl();
            this.resourceDiff = new Bentley.ECExchangeApplication.Controls.Differencing.ResourceDiffControl();
            this.splitContainerAll.Panel1.SuspendLayout();
            this.splitContainerAll.Panel2.SuspendLayout();
            this.splitContainerAll.SuspendLayout();
            this.splitContainerLeft.Panel1.SuspendLayout();
            this.splitContainerLeft.Panel2.SuspendLayout();
            this.splitContainerLeft.SuspendLayout();
            this.splitContainerDetails.Panel1.SuspendLayout();
            this.splitContainerDetails.Panel2.SuspendLayout();
            this.splitContainerDetails.SuspendLayout();
            this.SuspendLayout();
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "arrow_down_green.png");
            this.imageList.Images.SetKeyName(1, "folder.png");
            this.imageList.Images.SetKeyName(2, "document.png");
            this.imageList.Images.SetKeyName(3, "LefrRightArrow.bmp");
            this.imageList.Images.SetKeyName(4, "FolderOpened.bmp");
            // 
            // splitContainerAll
            // 
            this.splitContainerAll.Cursor = System.Windows.Forms.Cursors.Default;
            resources.ApplyResources(this.splitContainerAll, "splitContainerAll");
            this.splitContainerAll.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainerAll.Name = "splitContainerAll";
            // 
            // splitContainerAll.Panel1
            // 
            this.splitContainerAll.Panel1.Controls.Add(this.splitContainerLeft);
            // 
            // splitContainerAll.Panel2
            // 
            this.splitContainerAll.Panel2.Controls.Add(this.splitContainerDetails);
            this.splitContainerAll.TabStop = false;
            // 
            // splitContainerLeft
            // 
            resources.ApplyResources(this.splitContainerLeft, "splitContainerLeft");
            this.splitContainerLeft.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainerLeft.Name = "splitContainerLeft";
            // 
            // splitContainerLeft.Panel1
            // 
            this.splitContainerLeft.Panel1.Controls.Add(this.diffTree);
            // 
            // splitContainerLeft.Panel2
            // 
            this.splitContainerLeft.Panel2.Controls.Add(this.briefDetails);
            this.splitContainerLeft.TabStop = false;
            // 
            // diffTree
            // 
            this.diffTree.DiffManager = null;
            resources.ApplyResources(this.diffTree, "diffTree");
            this.diffTree.EnableCheckBoxes = true;
            this.diffTree.Mode = Bentley.ECExchangeApplication.Controls.Differencing.DiffNavigationMode.Groups;
            this.diffTree.Name = "diffTree";
            this.diffTree.ShowOnlyDifferent = false;
            this.diffTree.ProcessStarted += new System.EventHandler(this.diffTree_ProcessStarted);
            this.diffTree.SelectedNodeChanged += new System.EventHandler(this.diffTree_SelectedNodeChanged);
            this.diffTree.ProcessFinished += new System.EventHandler(this.diffTree_ProcessFinished);
            this.diffTree.FilterChanged += new System.EventHandler(this.diffTree_FilterChanged);
            // 
            // briefDetails
            // 
            this.briefDetails.DiffManager = null;
            resources.ApplyResources(this.briefDetails, "briefDetails");
            this.briefDetails.Name = "briefDetails";
            this.briefDetails.SelectedNode = null;
            this.briefDetails.TabStop = false;
            // 
            // splitContainerDetails
            // 
            resources.ApplyResources(this.splitContainerDetails, "splitContainerDetails");
            this.splitContainerDetails.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainerDetails.Name = "splitContainerDetails";
            // 
            // splitContainerDetails.Panel1
            // 
            this.splitContainerDetails.Panel1.Controls.Add(this.diffDetails);
            // 
            // splitContainerDetails.Panel2
            // 
            this.splitContainerDetails.Panel2.Controls.Add(this.resourceDiff);
            this.splitContainerDetails.TabStop = false;
            // 
            // diffDetails
            // 
            this.diffDetails.DiffManager = null;
            resources.ApplyResources(this.diffDetails, "diffDetails");
            this.diffDetails.Name = "diffDetails";
            this.diffDetails.PropertyFilter = "";
            this.diffDetails.SelectedNode = null;
            this.diffDetails.ShowOnlyDifferentObjects = false;
            this.diffDetails.ShowOnlyModifiedProperties = false;
            // 
            // diffManager1
            // 
            diffManager1.DataSource = null;
            diffManager1.ExternHasher = null;
            diffManager1.ExternValidator = null;
            hashedObjectSet1.Connection = null;
            instanceHasher1.DoublePrecision = -1;
            instanceHasher1.IgnoredProperties = null;
            instanceHasher1.StringsCaseSensitive = true;
            hashedObjectSet1.Hasher = instanceHasher1;
            diffManager1.SourceSet = hashedObjectSet1;
            hashedObjectSet2.Connection = null;
            instanceHasher2.DoublePrecision = -1;
            instanceHasher2.IgnoredProperties = null;
            instanceHasher2.StringsCaseSensitive = true;
            hashedObjectSet2.Hasher = instanceHasher2;
            diffManager1.TargetSet = hashedObjectSet2;
            this.resourceDiff.DiffManager = diffManager1;
            resources.ApplyResources(this.resourceDiff, "resourceDiff");
            this.resourceDiff.Name = "resourceDiff";
            this.resourceDiff.SelectedNode = null;
            // 
            // InnerDiffControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainerAll);
            this.Name = "InnerDiffControl";
            this.splitContainerAll.Panel1.ResumeLayout(false);
            this.splitContainerAll.Panel2.ResumeLayout(false);
            this.splitContainerAll.ResumeLayout(false);
            this.splitContainerLeft.Panel1.ResumeLayout(false);
            this.splitContainerLeft.Panel2.ResumeLayout(false);
            this.splitContainerLeft.ResumeLayout(false);
            this.splitContainerDetails.Panel1.ResumeLayout(false);
            this.splitContainerDetails.Panel2.ResumeLayout(false);
            this.splitContainerDetails.ResumeLayout(false);
            this.ResumeLayout(false);

            }

        #endregion

        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.SplitContainer splitContainerAll;
        private System.Windows.Forms.SplitContainer splitContainerLeft;
        private DiffTreeControl diffTree;
        private DiffDetailsControl diffDetails;
        private System.Windows.Forms.SplitContainer splitContainerDetails;
        private DelayedOperation _updateDetails;
        private BriefDetailsControl briefDetails;
        private ResourceDiffControl resourceDiff;
        }
    }
