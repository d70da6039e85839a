/*
 * Lists the tables of one database with their name, their counts of columns, indexes and foreign
 * keys, and their description. NamedObjectListControl builds rows through UpdateListViewItem and
 * follows the collection's add, remove and swap events. Edits to a listed table reach this control
 * through one TableChanged subscription on the collection's Database. That subscription is moved
 * whenever Items is replaced, and each change is applied through Find and UpdateListViewItem.
 */
using System;
using System.ComponentModel;
using Bentley.DBStructure.Properties;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// List control which envelopes database table collection.
    /// </summary>
    [CLSCompliant(false)]
    public class TableListControl : NamedObjectListControl
    {
        private System.ComponentModel.IContainer components = null;

        #region Construction
        /// <summary>
        /// Constructs a new instance of the <see cref="TableListControl"/> class.
        /// </summary>
        public TableListControl()
        {
            InitializeComponent();

            // Setup list view.
            ColumnHeader col1 = new ColumnHeader();
            ColumnHeader col2 = new ColumnHeader();
            ColumnHeader col3 = new ColumnHeader();
            ColumnHeader col4 = new ColumnHeader();
            ColumnHeader col5 = new ColumnHeader();

            this.SuspendLayout();

            // Five headers, in the order UpdateListViewItem writes its subitems.
            listView.Columns.AddRange(new ColumnHeader[]{col1, col2, col3, col4, col5});

            listView.MultiSelect = false;

            col1.Text = LocalizedStrings.Name;
            col1.Width = 150;
            col2.Text = LocalizedStrings.Columns;
            col2.Width = 60;
            col3.Text = LocalizedStrings.Indexes;
            col3.Width = 60;
            col4.Text = LocalizedStrings.ForeignKeys;
            col4.Width = 80;
            col5.Text = LocalizedStrings.Description;
            col5.Width = 350;

            this.ResumeLayout(false);

            // One stored instance, so the -= in UnsubscribeAdditionalEvents removes the handler
            // that the += added.
            tableChanged = new TableEventHandler(OnTableChanged);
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
            // TableListControl
            // 
            this.Name = "TableListControl";
            this.ResumeLayout(false);
		}

        #region Properties

        /// <summary>
        /// Gets or sets items.
        /// </summary>
        public TableCollection Items
        {
            get
            {
                return (base.Items as TableCollection);
            }
            set
            {
                // The base refills the list only when a different collection arrives; this call
                // rebuilds the rows even when the same collection is assigned again.
                base.Items = value;

                if (Items != null)
                {
                    FillList();
                }
            }
        }
        #endregion

        #region Event handling

        private TableEventHandler tableChanged;

        private void OnTableChanged(object sender, TableEventArgs iea)
        {
            // Tables that are not listed make Find return null and are ignored.
            ListViewItem lvi = Find(iea.Table);
            if (lvi != null)
            {
                UpdateListViewItem(lvi, iea.Table);
            }
        }

        /// <summary>
        /// Subscribes to table events.
        /// </summary>
        protected override void SubscribeAdditionalEvents()
        {
            TableCollection tables = Items;
            // With no owning database, only the collection's add, remove and swap events keep the
            // rows current.
            if (tables != null &&
                tables.Database != null)
            {
                Database db = tables.Database;
                db.TableChanged += tableChanged;
            }
        }

        /// <summary>
        /// Unsubscribes to table events.
        /// </summary>
        protected override void UnsubscribeAdditionalEvents()
        {
            TableCollection tables = Items;
            if (tables != null &&
                tables.Database != null)
            {
                Database db = tables.Database;
                db.TableChanged -= tableChanged;
            }
        }
        #endregion

        #region Helpers
        protected override void UpdateListViewItem(ListViewItem i, NamedObject namedObject)
        {
            Table t = namedObject as Table;

            // A fresh item from CreateItem holds just the name, so the three counts and the
            // description are appended; later calls overwrite them. A table with 5 columns, 2
            // indexes and 1 foreign key reads 5, 2 and 1. The counts are read at each call, so the
            // row changes only when TableChanged or a rebuild triggers one.
            if (i.SubItems.Count > 1)
            {
                i.Text = t.Name;
                i.SubItems[1].Text = t.Columns.Count.ToString();
                i.SubItems[2].Text = t.Indexes.Count.ToString();
                i.SubItems[3].Text = t.ForeignKeys.Count.ToString();
                i.SubItems[4].Text = t.Description;
            }
            else
            {
                i.SubItems.Add(t.Columns.Count.ToString());
                i.SubItems.Add(t.Indexes.Count.ToString());
                i.SubItems.Add(t.ForeignKeys.Count.ToString());
                i.SubItems.Add(t.Description);
            }
        }
        #endregion
    }
}
