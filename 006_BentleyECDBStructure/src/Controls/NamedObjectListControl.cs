using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Runtime.CompilerServices;
using System.Collections.Generic;
using Bentley.DBStructure.Properties;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Base class for controls that require listing of columns.
    /// The class allows is capable of browsing and modification of a list of columns.
    /// </summary>
    [CLSCompliant(false)]
    public class NamedObjectListControl : System.Windows.Forms.UserControl
    {
        #region Events

        /// <summary>
        /// Occurs when item is selected or deselected from the list.
        /// </summary>
        public event EventHandler SelectedItemsUpdated
        {
            // Synchronized accessors lock this instance while handlers are combined or removed.
            // The backing field is raised directly by ClearSelection and
            // listView_SelectedIndexChanged.
            [MethodImpl(MethodImplOptions.Synchronized)]
            add
            {
                m_selectedItemsUpdatedHandler += value;
            }

            [MethodImpl(MethodImplOptions.Synchronized)]
            remove
            {
                m_selectedItemsUpdatedHandler -= value;
            }
        }

        #endregion

        #region Fields

        private System.ComponentModel.Container components = null;
        private NamedObjectCollection _items;

        private NamedObjectEventHandler itemAdded;

        /// <summary>
        /// The list view which shows the items.
        /// </summary>
        protected System.Windows.Forms.ListView listView;

        private NamedObjectEventHandler itemRemoved;
        private NamedObjectSwappedEventHandler itemsSwapped;
        private ErrorProviderNotificationHandler errorNotificationHandler;
        private EventHandler m_selectedItemsUpdatedHandler;

        /// <summary>
        /// Defaults to true, matching the subscription the constructor always makes.
        /// </summary>
        private bool _selfDisableOnExternalErrors = true;

        #endregion

        #region Construction
        /// <summary>
        /// Constructs a new instance of the <see cref="NamedObjectListControl"/> class.
        /// </summary>
        public NamedObjectListControl()
        {
            InitializeComponent();

            itemAdded = new NamedObjectEventHandler(OnItemAdded);
            itemRemoved = new NamedObjectEventHandler(OnItemRemoved);
            itemsSwapped = new NamedObjectSwappedEventHandler(OnItemsSwapped);
            errorNotificationHandler = new ErrorProviderNotificationHandler(ErrorNotificationHandler);

            // The shared error provider keeps a reference to this control through this handler.
            // It is removed by setting SelfDisableOnExternalErrors to false or by disposing the control.
            ErrorProviderWithNotification.Instance.ErrorNotification += errorNotificationHandler;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets whether or not this control disables itself
        /// when an have been encountered in corresponding ErrorProvider.
        /// </summary>
        public bool SelfDisableOnExternalErrors
        {
            get
            {
                return _selfDisableOnExternalErrors;
            }

            set
            {
                _selfDisableOnExternalErrors = value;

                if (value)
                {
                    // The current error state is applied at once, instead of waiting for the next
                    // notification.
                    Enabled = !ErrorProviderWithNotification.Instance.GotErrors();
                    ErrorProviderWithNotification.Instance.ErrorNotification -= errorNotificationHandler;
                    ErrorProviderWithNotification.Instance.ErrorNotification += errorNotificationHandler;
                }
                else
                {
                    ErrorProviderWithNotification.Instance.ErrorNotification -= errorNotificationHandler;
                }
            }
        }

        /// <summary>
        /// Handles error notification.
        /// </summary>
        /// <param name="control">The control that is the source of the error.</param>
        /// <param name="message">The message.</param>
        private void ErrorNotificationHandler(Control control, string message)
        {
            if (_selfDisableOnExternalErrors)
            {
                // A null message means the error was cleared. Any other message, including an
                // empty one, disables the control.
                this.Enabled = (message == null);
            }
        }

        #endregion

        #region Dispose

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                ErrorProviderWithNotification.Instance.ErrorNotification -= errorNotificationHandler;
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        private void InitializeComponent()
		{
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NamedObjectListControl));
            this.listView = new System.Windows.Forms.ListView();
            this.SuspendLayout();
            // 
            // listView
            // 
            resources.ApplyResources(this.listView, "listView");
            this.listView.FullRowSelect = true;
            this.listView.GridLines = true;
            this.listView.HideSelection = false;
            this.listView.Name = "listView";
            this.listView.UseCompatibleStateImageBehavior = false;
            this.listView.View = System.Windows.Forms.View.Details;
            this.listView.SelectedIndexChanged += new System.EventHandler(this.listView_SelectedIndexChanged);
            // 
            // NamedObjectListControl
            // 
            this.Controls.Add(this.listView);
            this.Name = "NamedObjectListControl";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);
		}
		#region Properties

        /// <summary>
        /// Gets or sets the value indicating whether editing an item's name is allowed.
        /// </summary>
        public bool NameEdit
        {
            get
            {
                return listView.LabelEdit;
            }

            set
            {
                listView.LabelEdit = value;
            }
        }

        /// <summary>
        /// Gets or sets items collection which is browsed and modified.
        /// </summary>
        protected NamedObjectCollection Items
        {
            get
            {
                return _items;
            }

            set
            {
                // Assigning the same collection again does nothing, so handlers are not added
                // twice and the list is not refilled. The old collection must be unsubscribed
                // before the field changes, because UnsubscribeCollectionEvents reads Items.
                if (Items != value)
                {
                    UnsubscribeCollectionEvents();
                    _items = value;
                    SubscribeCollectionEvents();
                    FillList();
                }
            }
        }

        /// <summary>
        /// Gets an array of selected items. 
        /// </summary>
        public NamedObject[] SelectedItems
        {
            get
            {
                NamedObject[] selectedItems = new NamedObject[listView.SelectedItems.Count];
                for (int i = 0; i < listView.SelectedItems.Count; i++)
                {
                    // Tag holds the NamedObject that CreateItem stored.
                    selectedItems[i] = (NamedObject)(listView.SelectedItems[i].Tag);
                }
                return selectedItems;
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Clears the selection.
        /// </summary>
        public void ClearSelection()
        {
            listView.SelectedItems.Clear();
            if (_items == null || _items.Count == 0)
            {
                if (m_selectedItemsUpdatedHandler != null)
                {
                    m_selectedItemsUpdatedHandler(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// Selects item with the specified column name.
        /// </summary>
        /// <param name="name">The column name.</param>
        public void SelectItem(String name)
        {
            ListViewItem lvi = Find(name);
            if (lvi != null)
            {
                ClearSelection();
                lvi.Selected = true;
            }
        }

        /// <summary>
        /// Selects item with the specified column.
        /// </summary>
        /// <param name="no">The column to select.</param>
        public void SelectItem(NamedObject no)
        {
            // With no object given, the first row is selected as a default, if the list has any
            // rows.
            if (no == null)
            {
                ClearSelection();

                if (listView.Items.Count > 0)
                {
                    listView.Items[0].Selected = true;
                }
            }
            else
            {
                ListViewItem lvi = Find(no);
                if (lvi != null)
                {
                    ClearSelection();
                    lvi.Selected = true;
                }
            }

            listView.Refresh();
        }

        #endregion

        #region Helpers

        /// <summary>
        /// Fills the list.
        /// </summary>
        protected void FillList()
        {
            // Old rows are always cleared, so a null collection leaves an empty list.
            listView.Items.Clear();

            if (Items == null)
                return;

            foreach (NamedObject col in Items)
            {
                listView.Items.Add(CreateItem(col));
            }
        }

        /// <summary>
        /// Creates a <see cref="ListViewItem"/> item corresponding to item.
        /// </summary>
        /// <param name="c">The column.</param>
        /// <returns>Returns the newly created item.</returns>
        protected ListViewItem CreateItem(NamedObject c)
        {
            // The row starts with only the name sub-item. UpdateListViewItem then sees a count of
            // 1 and appends the remaining columns.
            ListViewItem lvi = new ListViewItem(c.Name);
            lvi.Tag = c;

            UpdateListViewItem(lvi, c);

            return lvi;
        }

        /// <summary>
        /// Returns a list view item which contains the specified column.
        /// </summary>
        /// <param name="colName">The column name to find.</param>
        /// <returns>Returns the list view item, containing column with <c>name</c>.</returns>
        protected ListViewItem Find(String colName)
        {
            foreach (ListViewItem lvi in listView.Items)
            {
                // Matches on name only. When names repeat, the first row in list order is
                // returned.
                if (((NamedObject)(lvi.Tag)).Name == colName)
                {
                    return (lvi);
                }
            }
            return null;
        }

        /// <summary>
        /// Returns a list view item which contains the specified column.
        /// </summary>
        /// <param name="col">The column to find.</param>
        /// <returns>Returns the list view item, containing column <c>col</c>.</returns>
        protected ListViewItem Find(NamedObject col)
        {
            foreach (ListViewItem lvi in listView.Items)
            {
                if (((NamedObject)(lvi.Tag)) == col)
                {
                    return (lvi);
                }
            }
            return null;
        }

        /// <summary>
        /// Subscribes to <c>Items</c> event.
        /// </summary>
        private void SubscribeCollectionEvents()
        {
            if (Items != null)
            {
                Items.ObjectAdded += itemAdded;
                Items.ObjectRemoved += itemRemoved;
                Items.ItemsSwapped += itemsSwapped;

                // Derived hooks run after the base subscriptions. Overrides read Items, which is
                // already the new collection at this point.
                SubscribeAdditionalEvents();
            }
        }

        /// <summary>
        /// Unsubscribes to <c>Items</c> event.
        /// </summary>
        private void UnsubscribeCollectionEvents()
        {
            if (Items != null)
            {
                Items.ObjectAdded -= itemAdded;
                Items.ObjectRemoved -= itemRemoved;
                Items.ItemsSwapped -= itemsSwapped;

                UnsubscribeAdditionalEvents();
            }
        }

        /// <summary>
        /// Rows stay in place while their objects trade Tags, selection and text. Both objects must
        /// already be listed, because Find returns null for an object that has no row.
        /// </summary>
        private void OnItemsSwapped(Object sender, NamedObjectSwappedEventArgs args)
        {
            ListViewItem item1 = Find(args.Object);
            ListViewItem item2 = Find(args.SecondNamedObject);

            item1.Tag = args.SecondNamedObject;
            item2.Tag = args.Object;

            // Selection follows the objects, so a selected object stays selected after the swap.
            bool item1Selected = item1.Selected;
            item1.Selected = item2.Selected;
            item2.Selected = item1Selected;

            UpdateListViewItem(item1, args.SecondNamedObject);
            UpdateListViewItem(item2, args.Object);
        }

        /// <summary>
        /// Occurs when item is added to Items.
        /// Override this to add additional functionality.
        /// </summary>
        protected virtual void OnItemAdded(Object sender, NamedObjectEventArgs args)
        {
            listView.Items.Add(CreateItem(args.Object));
        }

        /// <summary>
        /// Override this to add additional functionality.
        /// </summary>
        protected virtual void OnItemRemoved(Object sender, NamedObjectEventArgs args)
        {
            ListViewItem lvi = Find(args.Object.Name);

            if (lvi != null)
            {
                lvi.Remove();
            }
        }

        /// <summary>
        /// Initializes the additional subscribed events.
        /// Override this to add additional functionality.
        /// </summary>
        protected virtual void SubscribeAdditionalEvents()
        {
        }

        /// <summary>
        /// Disposes additional events.
        /// Override this to add additional functionality.
        /// </summary>
        protected virtual void UnsubscribeAdditionalEvents()
        {
        }
        /// <summary>
        /// Called with a fresh one-sub-item row from CreateItem, where sub-items must be appended.
        /// It is also called with a filled row after a change, where they must be overwritten.
        /// Overrides tell the two apart by SubItems.Count.
        /// </summary>
        protected virtual void UpdateListViewItem(ListViewItem i, NamedObject col)
        {
        }

        #endregion

        /// <summary>
        /// Relays every selection change of the list view to SelectedItemsUpdated subscribers.
        /// </summary>
        private void listView_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (m_selectedItemsUpdatedHandler != null)
            {
                m_selectedItemsUpdatedHandler(this, System.EventArgs.Empty);
            }
        }
    }
}
