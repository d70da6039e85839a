/*
 * Lists databases in a four-column view: name, number of tables, description and connection
 * string. NamedObjectListControl handles row creation, lookup and the collection's add, remove and
 * swap events, and it calls back into UpdateListViewItem and the subscription overrides here. Each
 * Database raises its own DatabaseChanged, so the handler is attached to every database
 * individually. It is attached when a database is added and for all of them when Items is
 * assigned, and detached on removal or when the collection is replaced. A change then refreshes
 * only that database's row.
 */
using System;
using System.ComponentModel;
using Bentley.DBStructure.Properties;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// List control which envelopes database collection.
    /// </summary>
    [CLSCompliant(false)]
    public class DatabaseListControl : NamedObjectListControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Construction
        /// <summary>
        /// Constructs a new instance of the <see cref="DatabaseListControl"/> class.
        /// </summary>
        public DatabaseListControl()
        {
            InitializeComponent();
            
            // Setup list view.
            ColumnHeader col1 = new ColumnHeader();
            ColumnHeader col2 = new ColumnHeader();
            ColumnHeader col3 = new ColumnHeader();
            ColumnHeader col4 = new ColumnHeader();

            this.SuspendLayout();

            // Column order must match the subitem order written by UpdateListViewItem.
            listView.Columns.AddRange(new ColumnHeader[]{col1, col2, col3, col4});

            // With single selection, SelectedItems holds at most one database.
            listView.MultiSelect = false;

            col1.Text = LocalizedStrings.Name;
            col1.Width = 150;
            col2.Text = LocalizedStrings.Tables;
            col2.Width = 60;
            col3.Text = LocalizedStrings.Description;
            col3.Width = 350;
            col4.Text = LocalizedStrings.ConnectionString;
            col4.Width = 200;

            this.ResumeLayout(false);
            
            // One delegate instance is kept, so every += and -= on a database refers to the same
            // handler.
            dbChanged = new DatabaseEventHandler(OnDBChanged);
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

        private void InitializeComponent()
		{
            this.SuspendLayout();
            // 
            // DatabaseListControl
            // 
            this.Name = "DatabaseListControl";
            this.ResumeLayout(false);

        }

        #region Properties

        /// <summary>
        /// Gets or sets the items.
        /// </summary>
        public DatabaseCollection Items
        {
            get
            {
                // Null if no collection is set or if the base holds a collection of another type.
                return (base.Items as DatabaseCollection);
            }
            set
            {
                // The base setter already refills the list when the collection changes. This extra
                // FillList also rebuilds the rows when the same collection is assigned again, a
                // case the base ignores.
                base.Items = value;

                if (Items != null)
                {
                    FillList();
                }
            }
        }
        #endregion

        #region Event handling
        private DatabaseEventHandler dbChanged;

        private void OnDBChanged(object sender, DatabaseEventArgs iea)
        {
            // Databases outside this list are ignored because Find returns null.
            ListViewItem lvi = Find(iea.Database);
            if (lvi != null)
            {
                UpdateListViewItem(lvi, iea.Database);
            }
        }

        /// <summary>
        /// Subscribes to the added database's change event.
        /// </summary>
        protected override void OnItemAdded(Object sender, NamedObjectEventArgs args)
        {
            // The base adds the row first, and then changes to the new database are tracked.
            base.OnItemAdded(sender, args);

            Database db = args.Object as Database;
            if (db != null)
            {
                db.DatabaseChanged += dbChanged;
            }
        }

        /// <summary>
        /// Unsubscribes from the removed database's change event.
        /// </summary>
        protected override void OnItemRemoved(Object sender, NamedObjectEventArgs args)
        {
            base.OnItemRemoved(sender, args);

            Database db = args.Object as Database;
            if (db != null)
            {
                db.DatabaseChanged -= dbChanged;
            }
        }

        /// <summary>
        /// Subscribes to database event.
        /// </summary>
        protected override void SubscribeAdditionalEvents()
        {
            // Called by the base after it subscribes to the new collection's events, so every
            // database already present is tracked too.
            if (Items != null)
            {
                foreach (Database db in Items)
                {
                    db.DatabaseChanged += dbChanged;
                }
            }
        }

        /// <summary>
        /// Unsubscribes to database event.
        /// </summary>
        protected override void UnsubscribeAdditionalEvents()
        {
            if (Items != null)
            {
                foreach (Database db in Items)
                {
                    db.DatabaseChanged -= dbChanged;
                }
            }
        }

        #endregion

        #region Helpers

        protected override void UpdateListViewItem(ListViewItem i, NamedObject namedObject)
        {
            Database db = namedObject as Database;

            // CreateItem builds an item holding only the name, so a count of 1 means the subitems
            // are appended. After that all four exist and are overwritten in place, which also
            // picks up a rename. A database with 3 tables shows 3 in the second column.
            if (i.SubItems.Count > 1)
            {
                i.Text = db.Name;
                i.SubItems[1].Text = db.Tables.Count.ToString();
                i.SubItems[2].Text = db.Description;
                i.SubItems[3].Text = db.ConnectionString;
            }
            else
            {
                i.SubItems.Add(db.Tables.Count.ToString());
                i.SubItems.Add(db.Description);
                i.SubItems.Add(db.ConnectionString);
            }
        }

        #endregion
    }
}
