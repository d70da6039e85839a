namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    partial class DiffControl
        {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
            {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DiffControl));
            this.panelButtons = new System.Windows.Forms.Panel();
            this.groupBox = new System.Windows.Forms.GroupBox();
            this.checkBoxLoadFiles = new System.Windows.Forms.CheckBox();
            this.checkBoxLoadFolders = new System.Windows.Forms.CheckBox();
            this.buttonDisconnect = new System.Windows.Forms.Button();
            this.labelSeparator = new System.Windows.Forms.Label();
            this.buttonRefresh = new System.Windows.Forms.Button();
            this.buttonCommit = new System.Windows.Forms.Button();
            this.buttonQuery = new System.Windows.Forms.Button();
            this.buttonConnect = new System.Windows.Forms.Button();
            this.contextMenuQuery = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miLoadQuery = new System.Windows.Forms.ToolStripMenuItem();
            this.miBuildQuery = new System.Windows.Forms.ToolStripMenuItem();
            this.labelSlave = new System.Windows.Forms.Label();
            this.labelMaster = new System.Windows.Forms.Label();
            this.tbTarget = new System.Windows.Forms.TextBox();
            this.tbSource = new System.Windows.Forms.TextBox();
            this.infoPanel = new System.Windows.Forms.Panel();
            this.innerDiffControl = new InnerDiffControl();
            this.panelButtons.SuspendLayout();
            this.groupBox.SuspendLayout();
            this.contextMenuQuery.SuspendLayout();
            this.infoPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelButtons
            // 
            this.panelButtons.Controls.Add(this.groupBox);
            this.panelButtons.Controls.Add(this.buttonDisconnect);
            this.panelButtons.Controls.Add(this.labelSeparator);
            this.panelButtons.Controls.Add(this.buttonRefresh);
            this.panelButtons.Controls.Add(this.buttonCommit);
            this.panelButtons.Controls.Add(this.buttonQuery);
            this.panelButtons.Controls.Add(this.buttonConnect);
            resources.ApplyResources(this.panelButtons, "panelButtons");
            this.panelButtons.Name = "panelButtons";
            // 
            // groupBox
            // 
            this.groupBox.Controls.Add(this.checkBoxLoadFiles);
            this.groupBox.Controls.Add(this.checkBoxLoadFolders);
            resources.ApplyResources(this.groupBox, "groupBox");
            this.groupBox.Name = "groupBox";
            this.groupBox.TabStop = false;
            // 
            // checkBoxLoadFiles
            // 
            resources.ApplyResources(this.checkBoxLoadFiles, "checkBoxLoadFiles");
            this.checkBoxLoadFiles.Name = "checkBoxLoadFiles";
            this.checkBoxLoadFiles.UseVisualStyleBackColor = true;
            this.checkBoxLoadFiles.CheckedChanged += new System.EventHandler(this.checkBoxLoadFiles_CheckedChanged);
            // 
            // checkBoxLoadFolders
            // 
            resources.ApplyResources(this.checkBoxLoadFolders, "checkBoxLoadFolders");
            this.checkBoxLoadFolders.Name = "checkBoxLoadFolders";
            this.checkBoxLoadFolders.UseVisualStyleBackColor = true;
            this.checkBoxLoadFolders.CheckedChanged += new System.EventHandler(this.checkBoxLoadFolders_CheckedChanged);
            // 
            // buttonDisconnect
            // 
            resources.ApplyResources(this.buttonDisconnect, "buttonDisconnect");
            this.buttonDisconnect.Name = "buttonDisconnect";
            this.buttonDisconnect.UseVisualStyleBackColor = true;
            this.buttonDisconnect.Click += new System.EventHandler(this.buttonDisconnect_Click);
            // 
            // labelSeparator
            // 
            this.labelSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            resources.ApplyResources(this.labelSeparator, "labelSeparator");
            this.labelSeparator.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.labelSeparator.Name = "labelSeparator";
            // 
            // buttonRefresh
            // 
            resources.ApplyResources(this.buttonRefresh, "buttonRefresh");
            this.buttonRefresh.Name = "buttonRefresh";
            this.buttonRefresh.UseVisualStyleBackColor = true;
            this.buttonRefresh.Click += new System.EventHandler(this.buttonRefresh_Click);
            // 
            // buttonCommit
            // 
            resources.ApplyResources(this.buttonCommit, "buttonCommit");
            this.buttonCommit.Name = "buttonCommit";
            this.buttonCommit.UseVisualStyleBackColor = true;
            this.buttonCommit.Click += new System.EventHandler(this.buttonCommit_Click);
            // 
            // buttonQuery
            // 
            resources.ApplyResources(this.buttonQuery, "buttonQuery");
            this.buttonQuery.Name = "buttonQuery";
            this.buttonQuery.UseVisualStyleBackColor = true;
            this.buttonQuery.Click += new System.EventHandler(this.buttonQuery_Click);
            // 
            // buttonConnect
            // 
            resources.ApplyResources(this.buttonConnect, "buttonConnect");
            this.buttonConnect.Name = "buttonConnect";
            this.buttonConnect.UseVisualStyleBackColor = true;
            this.buttonConnect.Click += new System.EventHandler(this.buttonConnect_Click);
            // 
            // contextMenuQuery
            // 
            this.contextMenuQuery.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
                this.miLoadQuery,
                this.miBuildQuery});
            this.contextMenuQuery.Name = "contextMenuQuery";
            resources.ApplyResources(this.contextMenuQuery, "contextMenuQuery");
            // 
            // miLoadQuery
            // 
            this.miLoadQuery.Name = "miLoadQuery";
            resources.ApplyResources(this.miLoadQuery, "miLoadQuery");
            this.miLoadQuery.Click += new System.EventHandler(this.miLoadQuery_Click);
            // 
            // miBuildQuery
            // 
            this.miBuildQuery.Name = "miBuildQuery";
            resources.ApplyResources(this.miBuildQuery, "miBuildQuery");
            this.miBuildQuery.Click += new System.EventHandler(this.miBuildQuery_Click);
            // 
            // labelSlave
            // 
            resources.ApplyResources(this.labelSlave, "labelSlave");
            this.labelSlave.Name = "labelSlave";
            // 
            // labelMaster
            // 
            resources.ApplyResources(this.labelMaster, "labelMaster");
            this.labelMaster.Name = "labelMaster";
            // 
            // tbTarget
            // 
            resources.ApplyResources(this.tbTarget, "tbTarget");
            this.tbTarget.Name = "tbTarget";
            this.tbTarget.ReadOnly = true;
            this.tbTarget.TabStop = false;
            // 
            // tbSource
            // 
            resources.ApplyResources(this.tbSource, "tbSource");
            this.tbSource.Name = "tbSource";
            this.tbSource.ReadOnly = true;
            this.tbSource.TabStop = false;
            // 
            // infoPanel
            // 
            this.infoPanel.Controls.Add(this.tbSource);
            this.infoPanel.Controls.Add(this.labelSlave);
            this.infoPanel.Controls.Add(this.tbTarget);
            this.infoPanel.Controls.Add(this.labelMaster);
            resources.ApplyResources(this.infoPanel, "infoPanel");
            this.infoPanel.Name = "infoPanel";
            // 
            // innerDiffControl
            // 
            resources.ApplyResources(this.innerDiffControl, "innerDiffControl");
            this.innerDiffControl.DiffManager = null;
            this.innerDiffControl.Name = "innerDiffControl";
            // 
            // DiffControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.innerDiffControl);
            this.Controls.Add(this.infoPanel);
            this.Controls.Add(this.panelButtons);
            this.Name = "DiffControl";
            this.panelButtons.ResumeLayout(false);
            this.groupBox.ResumeLayout(false);
            this.groupBox.PerformLayout();
            this.contextMenuQuery.ResumeLayout(false);
            this.infoPanel.ResumeLayout(false);
            this.infoPanel.PerformLayout();
            this.ResumeLayout(false);
            }

        #endregion

        private System.Windows.Forms.Label labelSeparator;
        private System.Windows.Forms.Panel panelButtons;
        private System.Windows.Forms.Button buttonCommit;
        private System.Windows.Forms.Button buttonQuery;
        private System.Windows.Forms.Button buttonConnect;
        private InnerDiffControl innerDiffControl;
        private System.Windows.Forms.Button buttonRefresh;
        private System.Windows.Forms.ContextMenuStrip contextMenuQuery;
        private System.Windows.Forms.ToolStripMenuItem miLoadQuery;
        private System.Windows.Forms.ToolStripMenuItem miBuildQuery;
        private System.Windows.Forms.Label labelSlave;
        private System.Windows.Forms.Label labelMaster;
        private System.Windows.Forms.TextBox tbTarget;
        private System.Windows.Forms.TextBox tbSource;
        private System.Windows.Forms.Panel infoPanel;
        private System.Windows.Forms.Button buttonDisconnect;
        private System.Windows.Forms.CheckBox checkBoxLoadFolders;
        private System.Windows.Forms.CheckBox checkBoxLoadFiles;
        private System.Windows.Forms.GroupBox groupBox;
        }
    }
