namespace Bentley.SQLECPlugin
    {
    partial class BaseSqlDbAuthenticationControl
        {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
			{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(BaseSqlDbAuthenticationControl));
            this.buttonBrowseDB = new System.Windows.Forms.Button();
            this.labelConnectionString = new System.Windows.Forms.Label();
            this.textBoxConnectionString = new System.Windows.Forms.TextBox();
            this.openMappingControl = new Bentley.EC.SchemaMapping.OpenMappingControl();
            this.textBoxMappingDirectories = new System.Windows.Forms.TextBox();
            this.buttonBrowse = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // buttonBrowseDB
            // 
            resources.ApplyResources(this.buttonBrowseDB, "buttonBrowseDB");
            this.buttonBrowseDB.Name = "buttonBrowseDB";
            this.buttonBrowseDB.Click += new System.EventHandler(this.buttonBrowseDB_Click);
            // 
            // labelConnectionString
            // 
            resources.ApplyResources(this.labelConnectionString, "labelConnectionString");
            this.labelConnectionString.Name = "labelConnectionString";
            // 
            // textBoxConnectionString
            // 
            resources.ApplyResources(this.textBoxConnectionString, "textBoxConnectionString");
            this.textBoxConnectionString.Name = "textBoxConnectionString";
            this.textBoxConnectionString.ReadOnly = true;
            // 
            // openMappingControl
            // 
            resources.ApplyResources(this.openMappingControl, "openMappingControl");
            this.openMappingControl.FixedSchema = false;
            this.openMappingControl.FixedTargetApplication = false;
            this.openMappingControl.Name = "openMappingControl";
            this.openMappingControl.SelectedMapping = "";
            this.openMappingControl.SelectedSchemaName = null;
            this.openMappingControl.SelectedTargetApplication = null;
            // 
            // textBoxMappingDirectories
            // 
            resources.ApplyResources(this.textBoxMappingDirectories, "textBoxMappingDirectories");
            this.textBoxMappingDirectories.Name = "textBoxMappingDirectories";
            this.textBoxMappingDirectories.ReadOnly = true;
            // 
            // buttonBrowse
            // 
            resources.ApplyResources(this.buttonBrowse, "buttonBrowse");
            this.buttonBrowse.Name = "buttonBrowse";
            this.buttonBrowse.UseVisualStyleBackColor = true;
            this.buttonBrowse.Click += new System.EventHandler(this.buttonBrowse_Click);
            // 
            // BaseSqlDbAuthenticationControl
            // 
            this.Controls.Add(this.textBoxMappingDirectories);
            this.Controls.Add(this.buttonBrowse);
            this.Controls.Add(this.openMappingControl);
            this.Controls.Add(this.buttonBrowseDB);
            this.Controls.Add(this.textBoxConnectionString);
            this.Controls.Add(this.labelConnectionString);
            this.Name = "BaseSqlDbAuthenticationControl";
            resources.ApplyResources(this, "$this");
            this.Load += new System.EventHandler(this.AuthenticationControl_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

			}
		#endregion

        private System.Windows.Forms.Button buttonBrowseDB;
        private EC.SchemaMapping.OpenMappingControl openMappingControl;
        private System.Windows.Forms.Label labelConnectionString;
        private System.Windows.Forms.TextBox textBoxConnectionString;
        private System.Windows.Forms.TextBox textBoxMappingDirectories;
        private System.Windows.Forms.Button buttonBrowse;
        }
    }
