namespace Bentley.ECExchangeApplication.Controls
    {
    partial class QueryListControl
        {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose ( bool disposing )
            {
            if ( disposing && ( components != null ) )
                {
                components.Dispose ();
                }

            base.Dispose ( disposing );
            }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
            {
            this.components = new System.ComponentModel.Container ();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager ( typeof ( QueryListControl ) );
            this.buttonProperties = new System.Windows.Forms.Button ();
            this.buttonAddQuery = new System.Windows.Forms.Button ();
            this.buttonRemoveQuery = new System.Windows.Forms.Button ();
            this.contextMenuAddNew = new System.Windows.Forms.ContextMenuStrip ( this.components );
            this.miLoad = new System.Windows.Forms.ToolStripMenuItem ();
            this.miCreateCustom = new System.Windows.Forms.ToolStripMenuItem ();
            this.miCreateGeneric = new System.Windows.Forms.ToolStripMenuItem ();
            this.buttonEdit = new System.Windows.Forms.Button ();
            this.imageList = new System.Windows.Forms.ImageList ( this.components );
            this.treeView = new System.Windows.Forms.TreeView ();
            this.buttonAddChild = new System.Windows.Forms.Button ();
            this.contextMenuQuery = new System.Windows.Forms.ContextMenuStrip ( this.components );
            this.miEdit = new System.Windows.Forms.ToolStripMenuItem ();
            this.miRename = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem1 = new System.Windows.Forms.ToolStripSeparator ();
            this.miAddChild = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem2 = new System.Windows.Forms.ToolStripSeparator ();
            this.miAddRecursion = new System.Windows.Forms.ToolStripMenuItem ();
            this.miRemoveRecursion = new System.Windows.Forms.ToolStripMenuItem ();
            this.miRecursionSeparator = new System.Windows.Forms.ToolStripSeparator ();
            this.miRemove = new System.Windows.Forms.ToolStripMenuItem ();
            this.toolStripMenuItem3 = new System.Windows.Forms.ToolStripSeparator ();
            this.miProperites = new System.Windows.Forms.ToolStripMenuItem ();
            this.buttonAddRecursion = new System.Windows.Forms.Button ();
            this.contextMenuAddNew.SuspendLayout ();
            this.contextMenuQuery.SuspendLayout ();
            this.SuspendLayout ();
            // 
            // buttonProperties
            // 
            resources.ApplyResources ( this.buttonProperties, "buttonProperties" );
            this.buttonProperties.Name = "buttonProperties";
            this.buttonProperties.Click += new System.EventHandler ( this.buttonProperties_Click );
            // 
            // buttonAddQuery
            // 
            resources.ApplyResources ( this.buttonAddQuery, "buttonAddQuery" );
            this.buttonAddQuery.Name = "buttonAddQuery";
            this.buttonAddQuery.Click += new System.EventHandler ( this.buttonAddQuery_Click );
            // 
            // buttonRemoveQuery
            // 
            resources.ApplyResources ( this.buttonRemoveQuery, "buttonRemoveQuery" );
            this.buttonRemoveQuery.Name = "buttonRemoveQuery";
            this.buttonRemoveQuery.Click += new System.EventHandler ( this.buttonRemoveQuery_Click );
            // 
            // contextMenuAddNew
            // 
            this.contextMenuAddNew.Items.AddRange ( new System.Windows.Forms.ToolStripItem [] {
            this.miLoad,
            this.miCreateCustom,
            this.miCreateGeneric} );
            this.contextMenuAddNew.Name = "contextMenuAddNew";
            resources.ApplyResources ( this.contextMenuAddNew, "contextMenuAddNew" );
            // 
            // miLoad
            // 
            resources.ApplyResources ( this.miLoad, "miLoad" );
            this.miLoad.Name = "miLoad";
            this.miLoad.Click += new System.EventHandler ( this.menuItemLoad_Click );
            // 
            // miCreateCustom
            // 
            this.miCreateCustom.Name = "miCreateCustom";
            resources.ApplyResources ( this.miCreateCustom, "miCreateCustom" );
            this.miCreateCustom.Click += new System.EventHandler ( this.menuItemCreateCustom_Click );
            // 
            // miCreateGeneric
            // 
            this.miCreateGeneric.Name = "miCreateGeneric";
            resources.ApplyResources ( this.miCreateGeneric, "miCreateGeneric" );
            this.miCreateGeneric.Click += new System.EventHandler ( this.menuItemCreateGeneric_Click );
            // 
            // buttonEdit
            // 
            resources.ApplyResources ( this.buttonEdit, "buttonEdit" );
            this.buttonEdit.Name = "buttonEdit";
            this.buttonEdit.Click += new System.EventHandler ( this.buttonEdit_Click );
            // 
            // imageList
            // 
            this.imageList.ImageStream = ( (System.Windows.Forms.ImageListStreamer) ( resources.GetObject ( "imageList.ImageStream" ) ) );
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName ( 0, "Bitmap.bmp" );
            // 
            // treeView
            // 
            resources.ApplyResources ( this.treeView, "treeView" );
            this.treeView.FullRowSelect = true;
            this.treeView.HideSelection = false;
            this.treeView.ImageList = this.imageList;
            this.treeView.LabelEdit = true;
            this.treeView.Name = "treeView";
            this.treeView.ShowNodeToolTips = true;
            this.treeView.AfterLabelEdit += new System.Windows.Forms.NodeLabelEditEventHandler ( this.treeView_AfterLabelEdit );
            this.treeView.AfterSelect += new System.Windows.Forms.TreeViewEventHandler ( this.treeView_AfterSelect );
            this.treeView.MouseDown += new System.Windows.Forms.MouseEventHandler ( this.treeView_MouseDown );
            this.treeView.KeyDown += new System.Windows.Forms.KeyEventHandler ( this.treeView_KeyDown );
            // 
            // buttonAddChild
            // 
            resources.ApplyResources ( this.buttonAddChild, "buttonAddChild" );
            this.buttonAddChild.Name = "buttonAddChild";
            this.buttonAddChild.Click += new System.EventHandler ( this.buttonAddChild_Click );
            // 
            // contextMenuQuery
            // 
            this.contextMenuQuery.Items.AddRange ( new System.Windows.Forms.ToolStripItem [] {
            this.miEdit,
            this.miRename,
            this.toolStripMenuItem1,
            this.miAddChild,
            this.toolStripMenuItem2,
            this.miAddRecursion,
            this.miRemoveRecursion,
            this.miRecursionSeparator,
            this.miRemove,
            this.toolStripMenuItem3,
            this.miProperites} );
            this.contextMenuQuery.Name = "contextMenuQuery";
            resources.ApplyResources ( this.contextMenuQuery, "contextMenuQuery" );
            // 
            // miEdit
            // 
            resources.ApplyResources ( this.miEdit, "miEdit" );
            this.miEdit.Name = "miEdit";
            this.miEdit.Click += new System.EventHandler ( this.miEdit_Click );
            // 
            // miRename
            // 
            this.miRename.Name = "miRename";
            resources.ApplyResources ( this.miRename, "miRename" );
            this.miRename.Click += new System.EventHandler ( this.miRename_Click );
            // 
            // toolStripMenuItem1
            // 
            this.toolStripMenuItem1.Name = "toolStripMenuItem1";
            resources.ApplyResources ( this.toolStripMenuItem1, "toolStripMenuItem1" );
            // 
            // miAddChild
            // 
            this.miAddChild.Name = "miAddChild";
            resources.ApplyResources ( this.miAddChild, "miAddChild" );
            this.miAddChild.Click += new System.EventHandler ( this.miAddChild_Click );
            // 
            // toolStripMenuItem2
            // 
            this.toolStripMenuItem2.Name = "toolStripMenuItem2";
            resources.ApplyResources ( this.toolStripMenuItem2, "toolStripMenuItem2" );
            // 
            // miAddRecursion
            // 
            this.miAddRecursion.Name = "miAddRecursion";
            resources.ApplyResources ( this.miAddRecursion, "miAddRecursion" );
            this.miAddRecursion.Click += new System.EventHandler ( this.miAddRecursion_Click );
            // 
            // miRemoveRecursion
            // 
            this.miRemoveRecursion.Name = "miRemoveRecursion";
            resources.ApplyResources ( this.miRemoveRecursion, "miRemoveRecursion" );
            this.miRemoveRecursion.Click += new System.EventHandler ( this.miRemoveRecursion_Click );
            // 
            // miRecursionSeparator
            // 
            this.miRecursionSeparator.Name = "miRecursionSeparator";
            resources.ApplyResources ( this.miRecursionSeparator, "miRecursionSeparator" );
            // 
            // miRemove
            // 
            this.miRemove.Name = "miRemove";
            resources.ApplyResources ( this.miRemove, "miRemove" );
            this.miRemove.Click += new System.EventHandler ( this.miRemove_Click );
            // 
            // toolStripMenuItem3
            // 
            this.toolStripMenuItem3.Name = "toolStripMenuItem3";
            resources.ApplyResources ( this.toolStripMenuItem3, "toolStripMenuItem3" );
            // 
            // miProperites
            // 
            resources.ApplyResources ( this.miProperites, "miProperites" );
            this.miProperites.Name = "miProperites";
            this.miProperites.Click += new System.EventHandler ( this.miProperites_Click );
            // 
            // buttonAddRecursion
            // 
            resources.ApplyResources ( this.buttonAddRecursion, "buttonAddRecursion" );
            this.buttonAddRecursion.Name = "buttonAddRecursion";
            this.buttonAddRecursion.Click += new System.EventHandler ( this.buttonAddRecursion_Click );
            // 
            // QueryListControl
            // 
            resources.ApplyResources ( this, "$this" );
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add ( this.buttonAddRecursion );
            this.Controls.Add ( this.treeView );
            this.Controls.Add ( this.buttonAddChild );
            this.Controls.Add ( this.buttonAddQuery );
            this.Controls.Add ( this.buttonRemoveQuery );
            this.Controls.Add ( this.buttonProperties );
            this.Controls.Add ( this.buttonEdit );
            this.Name = "QueryListControl";
            this.contextMenuAddNew.ResumeLayout ( false );
            this.contextMenuQuery.ResumeLayout ( false );
            this.ResumeLayout ( false );

            }

        #endregion

        private System.Windows.Forms.Button buttonProperties;
        private System.Windows.Forms.Button buttonAddQuery;
        private System.Windows.Forms.Button buttonRemoveQuery;
        private System.Windows.Forms.ContextMenuStrip contextMenuAddNew;
        private System.Windows.Forms.ToolStripMenuItem miLoad;
        private System.Windows.Forms.ToolStripMenuItem miCreateCustom;
        private System.Windows.Forms.ToolStripMenuItem miCreateGeneric;
        private System.Windows.Forms.Button buttonEdit;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.TreeView treeView;
        private System.Windows.Forms.Button buttonAddChild;
        private System.Windows.Forms.ContextMenuStrip contextMenuQuery;
        private System.Windows.Forms.ToolStripMenuItem miAddChild;
        private System.Windows.Forms.ToolStripMenuItem miEdit;
        private System.Windows.Forms.ToolStripMenuItem miProperites;
        private System.Windows.Forms.ToolStripMenuItem miRemove;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem1;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem2;
        private System.Windows.Forms.ToolStripSeparator toolStripMenuItem3;
        private System.Windows.Forms.ToolStripMenuItem miAddRecursion;
        private System.Windows.Forms.ToolStripMenuItem miRemoveRecursion;
        private System.Windows.Forms.ToolStripSeparator miRecursionSeparator;
        private System.Windows.Forms.ToolStripMenuItem miRename;
        private System.Windows.Forms.Button buttonAddRecursion;
        }
    }
