/*
 * Lists the indexes of one table in three columns: name, the Unique flag as text, and description.
 * NamedObjectListControl creates and finds the rows and follows the collection's add, remove and
 * swap events. For edits to an existing index, the control holds a single IndexChanged
 * subscription on the database reached through the collection's Table. Find drops events for
 * indexes that are not in this list.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using Bentley.DBStructure.Properties;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// List control which envelopes index collection.
    /// </summary>
    [CLSCompliant(false)]
    public class IndexListControl : NamedObjectListControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Construction

        /// <summary>
        /// Constructs a new instance of the <see cref="IndexListControl"/> class.
        /// </summary>
        public IndexListControl()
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
            col2.Text = LocalizedStrings.Unique;
            col2.Width = 70;
            col3.Text = LocalizedStrings.Description;
            col3.Width = 120;

            this.ResumeLayout(false);

            // Created once, so the same instance is added and removed by the subscription
            // overrides.
            indexChanged = new IndexEventHandler(OnIndexChanged);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets items.
        /// </summary>
        public IndexCollection Items
        {
            get
            {
                return (base.Items as IndexCollection);
            }

            set
            {
                // Assigning a different collection makes the base detach from the old one, attach
                // to the new one and refill the rows; assigning the same one does nothing.
                base.Items = value;
            }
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
            // IndexListControl
            // 
            this.Name = "IndexListControl";
            this.ResumeLayout(false);
		}

        #region Event handling
        IndexEventHandler indexChanged;

        private void OnIndexChanged(Object sender, IndexEventArgs iea)
        {
            // The database raises IndexChanged for indexes of every table; only those already
            // listed here are updated.
            ListViewItem lvi = Find(iea.Index);
            if (lvi != null)
            {
                UpdateListViewItem(lvi, iea.Index);
            }
        }
        /// <summary>
        /// Subscribes to index events.
        /// </summary>
        protected override void SubscribeAdditionalEvents()
        {
            IndexCollection indexes = Items;
            // A collection with no table, or a table with no database, gets no change
            // subscription.
            if (indexes != null &&
                indexes.Table != null)
            {
                Database db = indexes.Table.Database;
                if (db != null)
                {
                    db.IndexChanged += indexChanged;
                }
            }
        }

        /// <summary>
        /// Unsubscribes to index events.
        /// </summary>
        protected override void UnsubscribeAdditionalEvents()
        {
            IndexCollection indexes = Items;
            if (indexes != null &&
                indexes.Table != null)
            {
                Database db = indexes.Table.Database;
                if (db != null)
                {
                    db.IndexChanged -= indexChanged;
                }
            }
        }
        #endregion

        #region Helpers
        protected override void UpdateListViewItem(ListViewItem i, NamedObject namedObject)
        {
            Index index = namedObject as Index;

            // CreateItem leaves only the name subitem, so the first call appends two and later
            // calls overwrite all three. Unique is shown through bool.ToString, so a unique index
            // reads True.
            if (i.SubItems.Count > 1)
            {
                i.Text = index.Name;
                i.SubItems[1].Text = index.Unique.ToString();
                i.SubItems[2].Text = index.Description;
            }
            else
            {
                i.SubItems.Add(index.Unique.ToString());
                i.SubItems.Add(index.Description);
            }
        }
        #endregion
    }
}
