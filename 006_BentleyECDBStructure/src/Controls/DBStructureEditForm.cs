/*
 * Shows a database collection in a tree editor inside a dialog-style form: the constructor builds
 * the controls, binds the collection, expands the top of the tree and gives the tree control this
 * form's context menu.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Resources;
using Bentley.Exceptions;

namespace Bentley.EC.DBStructure.Controls
{
    [CLSCompliant(false)]
	public class DBStructureEditForm : System.Windows.Forms.Form
	{
		private ContextMenu contextMenu;
		private DataBaseTreeControl dataBaseTreeControl;

		private System.ComponentModel.Container components;

		/// <summary>
		/// Creates the form showing the given database collection in the tree editor.
		/// </summary>
		public DBStructureEditForm(DatabaseCollection dbs)
		{			
			InitializeComponent();

			// This must follow InitializeComponent, which sets Database to null.
			dataBaseTreeControl.Database = dbs;

			// Expand the first four levels of the tree.
			TreeNode node = dataBaseTreeControl.DataBaseTree.TreeView.Nodes[0];
			int i = 0;
			// Only the first-child chain is expanded, so siblings stay collapsed; the loop stops
			// early on shallower trees.
			while (i < 4 && node != null)
			{
				node.Expand();
				node = node.FirstNode;
				i++;
			}

			// Add custom context menu
			dataBaseTreeControl.DynamicContextMenu = this.contextMenu;
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Owned components are released only on explicit disposal.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
			#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DBStructureEditForm));
            this.contextMenu = new System.Windows.Forms.ContextMenu();
            this.dataBaseTreeControl = new Bentley.EC.DBStructure.Controls.DataBaseTreeControl();
            this.SuspendLayout();
            // 
            // dataBaseTreeControl
            // 
            this.dataBaseTreeControl.Database = null;
            resources.ApplyResources(this.dataBaseTreeControl, "dataBaseTreeControl");
            this.dataBaseTreeControl.DynamicContextMenu = null;
            this.dataBaseTreeControl.Name = "dataBaseTreeControl";
            // 
            // DBStructureEditForm
            // 
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.dataBaseTreeControl);
            this.MinimizeBox = false;
            this.Name = "DBStructureEditForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
		}
		#endregion
	}
}
