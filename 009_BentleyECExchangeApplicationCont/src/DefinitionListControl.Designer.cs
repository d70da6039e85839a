namespace Bentley.ECExchangeApplication.Controls
{
    partial class DefinitionListControl
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DefinitionListControl));
            this.listView = new System.Windows.Forms.ListView();
            this.columnHeaderSession = new System.Windows.Forms.ColumnHeader();
            this.columnHeaderSource = new System.Windows.Forms.ColumnHeader();
            this.columnHeaderTarget = new System.Windows.Forms.ColumnHeader();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miExecute = new System.Windows.Forms.ToolStripMenuItem();
            this.miRunDifferencing = new System.Windows.Forms.ToolStripMenuItem();
            this.createDefinitionCopyToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.miSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.miValidate = new System.Windows.Forms.ToolStripMenuItem();
            this.miSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.miSave = new System.Windows.Forms.ToolStripMenuItem();
            this.miDelete = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenuNew = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miNew = new System.Windows.Forms.ToolStripMenuItem();
            this.contextMenu.SuspendLayout();
            this.contextMenuNew.SuspendLayout();
            this.SuspendLayout();
            // 
            // listView
            // 
            this.listView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeaderSession,
            this.columnHeaderSource,
            this.columnHeaderTarget});
            resources.ApplyResources(this.listView, "listView");
            this.listView.FullRowSelect = true;
            this.listView.GridLines = true;
            this.listView.HideSelection = false;
            this.listView.LabelEdit = true;
            this.listView.LargeImageList = this.imageList;
            this.listView.MultiSelect = false;
            this.listView.Name = "listView";
            this.listView.SmallImageList = this.imageList;
            this.listView.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listView.UseCompatibleStateImageBehavior = false;
            this.listView.View = System.Windows.Forms.View.Details;
            this.listView.AfterLabelEdit += new System.Windows.Forms.LabelEditEventHandler(this.listView_AfterLabelEdit);
            this.listView.SelectedIndexChanged += new System.EventHandler(this.listView_SelectedIndexChanged);
            this.listView.DoubleClick += new System.EventHandler(this.listView_DoubleClick);
            this.listView.MouseUp += new System.Windows.Forms.MouseEventHandler(this.listView_MouseUp);
            this.listView.KeyDown += new System.Windows.Forms.KeyEventHandler(this.listView_KeyDown);
            // 
            // columnHeaderSession
            // 
            resources.ApplyResources(this.columnHeaderSession, "columnHeaderSession");
            // 
            // columnHeaderSource
            // 
            resources.ApplyResources(this.columnHeaderSource, "columnHeaderSource");
            // 
            // columnHeaderTarget
            // 
            resources.ApplyResources(this.columnHeaderTarget, "columnHeaderTarget");
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Magenta;
            this.imageList.Images.SetKeyName(0, "Bitmap.bmp");
            // 
            // contextMenu
            // 
            this.contextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miExecute,
            this.miRunDifferencing,
            this.createDefinitionCopyToolStripMenuItem,
            this.miSeparator2,
            this.miValidate,
            this.miSeparator1,
            this.miSave,
            this.miDelete});
            this.contextMenu.Name = "contextMenu";
            resources.ApplyResources(this.contextMenu, "contextMenu");
            // 
            // miExecute
            // 
            resources.ApplyResources(this.miExecute, "miExecute");
            this.miExecute.Name = "miExecute";
            this.miExecute.Click += new System.EventHandler(this.miExecute_Click);
            // 
            // miRunDifferencing
            // 
            this.miRunDifferencing.Name = "miRunDifferencing";
            resources.ApplyResources(this.miRunDifferencing, "miRunDifferencing");
            this.miRunDifferencing.Click += new System.EventHandler(this.miRunDifferencing_Click);
            // 
            // createDefinitionCopyToolStripMenuItem
            // 
            resources.ApplyResources(this.createDefinitionCopyToolStripMenuItem, "createDefinitionCopyToolStripMenuItem");
            this.createDefinitionCopyToolStripMenuItem.Name = "createDefinitionCopyToolStripMenuItem";
            this.createDefinitionCopyToolStripMenuItem.Click += new System.EventHandler(this.createDefinitionCopyToolStripMenuItem_Click);
            // 
            // miSeparator2
            // 
            this.miSeparator2.Name = "miSeparator2";
            resources.ApplyResources(this.miSeparator2, "miSeparator2");
            // 
            // miValidate
            // 
            resources.ApplyResources(this.miValidate, "miValidate");
            this.miValidate.Name = "miValidate";
            this.miValidate.Click += new System.EventHandler(this.miValidate_Click);
            // 
            // miSeparator1
            // 
            this.miSeparator1.Name = "miSeparator1";
            resources.ApplyResources(this.miSeparator1, "miSeparator1");
            // 
            // miSave
            // 
            resources.ApplyResources(this.miSave, "miSave");
            this.miSave.Name = "miSave";
            this.miSave.Click += new System.EventHandler(this.miSave_Click);
            // 
            // miDelete
            // 
            this.miDelete.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text;
            resources.ApplyResources(this.miDelete, "miDelete");
            this.miDelete.Name = "miDelete";
            this.miDelete.Click += new System.EventHandler(this.miDelete_Click);
            // 
            // contextMenuNew
            // 
            this.contextMenuNew.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miNew});
            this.contextMenuNew.Name = "contextMenuNew";
            resources.ApplyResources(this.contextMenuNew, "contextMenuNew");
            // 
            // miNew
            // 
            resources.ApplyResources(this.miNew, "miNew");
            this.miNew.Name = "miNew";
            this.miNew.Click += new System.EventHandler(this.miNew_Click);
            // 
            // this
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.listView);
            this.Name = "DefinitionListControl";
            this.contextMenu.ResumeLayout(false);
            this.contextMenuNew.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.ListView listView;
        private System.Windows.Forms.ColumnHeader columnHeaderSession;
        private System.Windows.Forms.ColumnHeader columnHeaderSource;
        private System.Windows.Forms.ColumnHeader columnHeaderTarget;
        private System.Windows.Forms.ImageList imageList;
        private System.Windows.Forms.ContextMenuStrip contextMenu;
        private System.Windows.Forms.ToolStripMenuItem miDelete;
        private System.Windows.Forms.ToolStripMenuItem miSave;
        private System.Windows.Forms.ToolStripMenuItem miValidate;
        private System.Windows.Forms.ToolStripMenuItem miExecute;
        private System.Windows.Forms.ToolStripSeparator miSeparator1;
        private System.Windows.Forms.ToolStripSeparator miSeparator2;
        private System.Windows.Forms.ContextMenuStrip contextMenuNew;
        private System.Windows.Forms.ToolStripMenuItem miNew;
        private System.Windows.Forms.ToolStripMenuItem miRunDifferencing;
        private System.Windows.Forms.ToolStripMenuItem createDefinitionCopyToolStripMenuItem;
    }
}
