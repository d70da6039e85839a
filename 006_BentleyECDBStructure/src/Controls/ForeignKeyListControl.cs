/*
 * Lists the foreign keys of one table in three columns: name, the name of the table given by
 * ParentTable, and description. Row handling comes from NamedObjectListControl. Change tracking is
 * a single subscription to ForeignKeyChanged on the database that owns the collection's table, and
 * Find filters out keys that are not listed here. Double-clicking the single selected row opens
 * ForeignKeyEditorForm modally for that key.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Bentley.DBStructure.Properties;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// List control which envelopes foreign key collection.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyListControl : NamedObjectListControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Construction
        /// <summary>
        /// Constructs a new instance of the <see cref="ForeignKeyListControl"/> class.
        /// </summary>
        public ForeignKeyListControl()
        {
            InitializeComponent();

            // Setup list view.
            ColumnHeader col1 = new ColumnHeader();
            ColumnHeader col2 = new ColumnHeader();
            ColumnHeader col3 = new ColumnHeader();

            this.SuspendLayout();

            listView.Columns.AddRange(new ColumnHeader[]{col1, col2, col3});

            listView.MultiSelect = false;

            col1.Text = LocalizedStrings.Name;
            col1.Width = 150;
            col2.Text = LocalizedStrings.TargetTable;
            col2.Width = 100;
            col3.Text = LocalizedStrings.Description;
            col3.Width = 300;

            this.ResumeLayout(false);

            // Kept as one instance, so the subscription added in SubscribeAdditionalEvents is the
            // one removed later.
            fkChanged = new ForeignKeyEventHandler(OnForeignKeyChanged);
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if( disposing )
            {
                if(components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        /// <summary>
        /// The list view already exists here because the base constructor runs before this one;
        /// only the double-click handler is added.
        /// </summary>
        private void InitializeComponent()
		{
            this.SuspendLayout();
            this.listView.DoubleClick += new System.EventHandler(this.listView_DoubleClick);
            // 
            // ForeignKeyListControl
            // 
            this.Name = "ForeignKeyListControl";
            this.ResumeLayout(false);
		}

        #region Properties

        /// <summary>
        /// Gets or sets items.
        /// </summary>
        public ForeignKeyCollection Items
        {
            get
            {
                return (base.Items as ForeignKeyCollection);
            }

            set
            {
                // The base setter swaps subscriptions and refills the list only when a different
                // collection is assigned.
                base.Items = value;
            }
        }

        #endregion
        
        #region Event handling

        private ForeignKeyEventHandler fkChanged;

        private void OnForeignKeyChanged(object sender, ForeignKeyEventArgs iea)
        {
            // Changes to keys of other tables arrive through the same database event and are
            // dropped when Find returns null.
            ListViewItem lvi = Find(iea.ForeignKey);
            if (lvi != null)
            {
                UpdateListViewItem(lvi, iea.ForeignKey);
            }
        }

        /// <summary>
        /// Subscribes to FK events.
        /// </summary>
        protected override void SubscribeAdditionalEvents()
        {
            ForeignKeyCollection fks = Items;
            // Without an owning table or database no change subscription is made. The rows then
            // update only through the collection's add, remove and swap events.
            if (fks != null &&
                fks.Table != null)
            {
                Database db = fks.Table.Database;
                if (db != null)
                {
                    db.ForeignKeyChanged += fkChanged;
                }
            }
        }

        /// <summary>
        /// Unsubscribes to FK events.
        /// </summary>
        protected override void UnsubscribeAdditionalEvents()
        {
            // Follows the same Table.Database chain as the subscription, so it detaches from the
            // database reached through the current collection.
            ForeignKeyCollection fks = Items;
            if (fks != null &&
                fks.Table != null)
            {
                Database db = fks.Table.Database;
                if (db != null)
                {
                    db.ForeignKeyChanged -= fkChanged;
                }
            }
        }
        #endregion

        #region Helpers

        protected override void UpdateListViewItem(ListViewItem i, NamedObject col)
        {
            ForeignKey fk = col as ForeignKey;

            // The first call, from CreateItem, finds only the name and appends two subitems. Later
            // calls overwrite the name, the parent table name and the description in place.
            if (i.SubItems.Count > 1)
            {
                i.Text = fk.Name;
                i.SubItems[1].Text = fk.ParentTable.Name;
                i.SubItems[2].Text = fk.Description;
            }
            else
            {
                i.SubItems.Add(fk.ParentTable.Name);
                i.SubItems.Add(fk.Description);
            }
        }
        #endregion

        private void listView_DoubleClick(object sender, EventArgs e)
        {
            NamedObject [] namedObjects = SelectedItems;
            // Nothing opens when no row is selected; with MultiSelect off, the length is otherwise
            // 1.
            if (namedObjects.Length == 1)
            {
                ForeignKeyEditorForm editor = new ForeignKeyEditorForm(namedObjects[0] as ForeignKey);
                editor.ShowDialog();
            }
        }
    }
}
