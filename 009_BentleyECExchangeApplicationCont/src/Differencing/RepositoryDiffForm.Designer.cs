namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    partial class RepositoryDiffForm
        {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private DiffControl diffControl;
        private System.Windows.Forms.Button buttonCommit;
        private ProgressControl progressControl;

        #region Windows Form Designer generated code
        private void InitializeComponent()
            {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RepositoryDiffForm));
            this.buttonCommit = new System.Windows.Forms.Button();
            this.progressControl = new Bentley.ECExchangeApplication.Controls.Differencing.ProgressControl();
            this.diffControl = new Bentley.ECExchangeApplication.Controls.Differencing.DiffControl();
            this.SuspendLayout();
            // 
            // buttonCommit
            // 
            resources.ApplyResources(this.buttonCommit, "buttonCommit");
            this.buttonCommit.Name = "buttonCommit";
            this.buttonCommit.UseVisualStyleBackColor = true;
            this.buttonCommit.Click += new System.EventHandler(this.buttonCommit_Click);
            // 
            // progressControl
            // 
            resources.ApplyResources(this.progressControl, "progressControl");
            this.progressControl.DiffControl = null;
            this.progressControl.Name = "progressControl";
            this.progressControl.Progress = 0;
            this.progressControl.Status = "   ";
            // 
            // diffControl
            // 
            resources.ApplyResources(this.diffControl, "diffControl");
            this.diffControl.DataSource = null;
            this.diffControl.ExternHasher = null;
            this.diffControl.ExternValidator = null;
            this.diffControl.InstanceComparer = null;
            this.diffControl.IsReadOnly = false;
            this.diffControl.Name = "diffControl";
            this.diffControl.NavigationMode = Bentley.ECExchangeApplication.Controls.Differencing.DiffNavigationMode.Groups;
            this.diffControl.Session = null;
            this.diffControl.ShowButtons = false;
            this.diffControl.ShowInfoPanel = true;
            this.diffControl.SourceLabel = "<none>";
            this.diffControl.TargetLabel = "<node>";
            this.diffControl.ProcessStarted += new System.EventHandler(this.diffControl_ProcessStarted);
            this.diffControl.ProcessInProgress += new System.EventHandler<Bentley.ECExchangeApplication.Controls.Differencing.ProgressEventArgs>(this.diffControl_ProcessInProgress);
            this.diffControl.HasCheckedNodesChanged += new System.EventHandler(this.diffControl_HasCheckedNodesChanged);
            this.diffControl.ProcessFinished += new System.EventHandler(this.diffControl_ProcessFinished);
            // 
            // RepositoryDiffForm
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.progressControl);
            this.Controls.Add(this.buttonCommit);
            this.Controls.Add(this.diffControl);
            this.KeyPreview = true;
            this.MinimizeBox = false;
            this.Name = "RepositoryDiffForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Load += new System.EventHandler(this.RepositoryDiffForm_Load);
            this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.RepositoryDiffForm_KeyPress);
            this.Move += new System.EventHandler(this.RepositoryDiffForm_Move);
            this.Resize += new System.EventHandler(this.RepositoryDiffForm_Resize);
            this.ResumeLayout(false);

            }
        #endregion
        }
    }
