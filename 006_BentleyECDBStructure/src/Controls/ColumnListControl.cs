/*
 * ColumnListControl shows a table's columns in a list view with name, type and description cells,
 * building on NamedObjectListControl. The constructor adds the three headers and creates one
 * ColumnEventHandler. The subscribe and unsubscribe overrides attach that handler to, and detach
 * it from, the ColumnChanged event of the database that owns the listed table. When the event
 * fires, the handler looks up the changed column's row and refreshes it through
 * UpdateListViewItem.
 */
using System;
using System.Resources;
using System.Windows.Forms;
using System.ComponentModel;
using Bentley.Exceptions;

namespace Bentley.EC.DBStructure.Controls
{
    [System.CLSCompliant(false)]
    public class ColumnListControl : NamedObjectListControl
    {
        #region Private fields and constructor

        private Container components = null;
        /// <summary>
        /// One delegate instance is created in the constructor and reused by both the += and the -=
        /// calls.
        /// </summary>
        private ColumnEventHandler columnChanged;

        public ColumnListControl()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            ColumnHeader columnHeaderName = new ColumnHeader();
            ColumnHeader columnHeaderType = new ColumnHeader();
            ColumnHeader columnHeaderDescription = new ColumnHeader();
            SuspendLayout();
            this.listView.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] { columnHeaderName, columnHeaderType, columnHeaderDescription });
            columnHeaderName.Text = LocalizedStrings.Name;
            columnHeaderName.Width = 150;
            columnHeaderType.Text = LocalizedStrings.Type;
            columnHeaderType.Width = 70;
            columnHeaderDescription.Text = LocalizedStrings.Description;
            columnHeaderDescription.Width = 120;
            ResumeLayout(false);

            columnChanged = new ColumnEventHandler(OnColumnChanged);
        }

        /// <summary>
        /// The getter returns null when the base collection is not a BaseColumnCollection, because
        /// the as cast yields null; the subscribe methods then attach nothing.
        /// </summary>
        public new BaseColumnCollection Items
        {
            get
            {
                return base.Items as BaseColumnCollection;
            }
            set
            {
                base.Items = value;
            }
        }

        #endregion Private fields and constructor

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
		protected override void Dispose(bool disposing)
		{
            if (disposing && components != null)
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
            this.SuspendLayout();
            // 
            // ColumnListControl
            // 
            this.Name = "ColumnListControl";
            this.ResumeLayout(false);
        }
        #endregion Component Designer generated code

        #region Event Handlers

        private void OnColumnChanged(object sender, ColumnEventArgs e)
        {
            // Find returns null for a column that is not in this list, for example a column of
            // another table in the same database, so such changes are ignored.
            ListViewItem i = Find(e.Column);
            if (i != null)
                UpdateListViewItem(i, e.Column);
        }

        #endregion Event Handlers

        /// <summary>
        /// Walks Items, then Table, then Database and stops at the first null, so no handler is
        /// attached unless the list is bound to a table inside a database.
        /// </summary>
        protected override void SubscribeAdditionalEvents()
        {
            BaseColumnCollection items = this.Items;
            if ( items == null )
                return;
            if ( items.Table == null )
                return;
            if ( items.Table.Database == null )
                return;

            items.Table.Database.ColumnChanged += columnChanged;
        }

        /// <summary>
        /// Resolves the database from Items at the time of the call, so it detaches from whichever
        /// database Items points to now.
        /// </summary>
        protected override void UnsubscribeAdditionalEvents()
        {
            BaseColumnCollection items = this.Items;
            if ( items == null )
                return;
            if ( items.Table == null )
                return;
            if ( items.Table.Database == null )
                return;

            items.Table.Database.ColumnChanged -= columnChanged;
        }

        protected override void UpdateListViewItem(ListViewItem i, NamedObject namedObject)
        {
            Column column = namedObject as Column;
            // More than one sub-item means the type and description cells already exist, so they
            // are overwritten along with the name; a new row holds only its first cell, so the two
            // cells are appended instead.
            if (i.SubItems.Count > 1)
            {
                i.Text = column.Name;
                i.SubItems[1].Text = column.Type.DbTypeStr;
                i.SubItems[2].Text = column.Description;
            }
            else
            {
                i.SubItems.Add(column.Type.DbTypeStr);
                i.SubItems.Add(column.Description);
            }
        }
    }
}
