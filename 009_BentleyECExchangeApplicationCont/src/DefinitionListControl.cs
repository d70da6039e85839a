/*
 * Shows Definition objects in a sortable details list, one row each with name, source and target
 * labels, and keeps the Definition in each row's Tag so every lookup reads back from the rows.
 * Public methods add, find, update, select and remove rows by Definition.Id. Selection changes and
 * accepted renames are raised as events. Right-click menus, double-click and the Delete key all
 * forward to MainControl, which must be set before the user can reach them.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Windows.Forms;
using Bentley.ECExchange;
using Bentley.ECExchangeApplication.Utilities;

namespace Bentley.ECExchangeApplication.Controls
{
    internal partial class DefinitionListControl : UserControl
    {
        ListViewSortManager _sortMgr;
        ExchangeMainControl _mainControl;
        ContextMenuStrip _curContextMenu;
        public DefinitionListControl()
        {
            InitializeComponent();

            // One text sorter per column, in the order session, source, target, matching the three
            // headers added in InitializeComponent.
            Type[] types = { typeof(ListViewTextSort), typeof(ListViewTextSort), typeof(ListViewTextSort) };
            _sortMgr = new ListViewSortManager(this.listView, types, -1, SortOrder.Ascending);

            // AddListViewItem gives every row ImageIndex 1, so the loaded strip needs at least two
            // images.
            UIHelper.LoadImages(imageList, "Bentley.ECExchangeApplication.Controls.Resources.SessionIcons.bmp");
            listView.SmallImageList = imageList;
        }

        #region properties

        /// <summary>
        /// MultiSelect is off, so at most one row is selected; returns null when none is.
        /// </summary>
        public Definition SelectedDefinition
        {
            get
            {
                ListView.SelectedListViewItemCollection listItems = listView.SelectedItems;
                if (listItems.Count > 0)
                    return (Definition)listItems[0].Tag;
                return null;
            }
        }

        public ExchangeMainControl MainControl
        {
            get { return _mainControl; }
            set { _mainControl = value; }
        }

        #endregion

        #region Events

        public event EventHandler SelectedDefinitionChanged;
        public event LabelEditEventHandler DefinitionNameUpdated;

        #endregion

        #region public methods

        public bool ReadOnly
        {
            get { return listView.LabelEdit; }
            set
            {
                listView.LabelEdit = value;
            }
        }

        /// <summary>
        /// Selecting the new row raises SelectedIndexChanged and so SelectedDefinitionChanged.
        /// </summary>
        public void AddDefinition(Definition definition)
        {
            ListViewItem lvi = AddListViewItem(definition);
            lvi.Selected = true;
            lvi.EnsureVisible();
        }

        /// <summary>
        /// Any exception, such as an element that is not a Definition or a null one, ends the loop
        /// and is only traced; rows added before it stay in the list.
        /// </summary>
        public void AddDefinitionList(IEnumerable en)
        {
            try
            {
                foreach (Definition definition in en)
                {
                    AddListViewItem(definition);
                }
            }
            catch (Exception x)
            {
                Trace.WriteLine(x.Message, x.Source + x.StackTrace);
            }
        }

        /// <summary>
        /// Clears the definition list.
        /// </summary>
        public void ClearList()
        {
            listView.Items.Clear();
        }

        /// <summary>
        /// Needs a current selection, since SelectedIndices[0] is read first. Afterwards the row
        /// that moved into the old index is selected, else the last row. Example: three rows,
        /// remove index 2; two remain, 2 is not below 2, so index 1 is selected.
        /// </summary>
        public void RemoveSelectedDefinition()
        {
            int prevSelectedIdx = this.listView.SelectedIndices[0];
            RemoveDefinition(this.SelectedDefinition.Id);

            if (prevSelectedIdx < this.listView.Items.Count)
                this.listView.Items[prevSelectedIdx].Selected = true;
            else if (this.listView.Items.Count > 0)
                this.listView.Items[this.listView.Items.Count - 1].Selected = true;
        }

        /// <summary>
        /// The id must belong to a listed row, because FindListViewItem returns null for an unknown
        /// id.
        /// </summary>
        public void RemoveDefinition(Guid id)
        {
            ListViewItem lvi = FindListViewItem(id);
            lvi.Remove();
        }

        /// <summary>
        /// Unknown ids are ignored here.
        /// </summary>
        public void SelectDefinition(Guid id)
        {
            ListViewItem lvi = FindListViewItem(id);

            if (lvi != null)
            {
                lvi.Selected = true;
                lvi.EnsureVisible();
            }
        }

        /// <summary>
        /// Sub-items 1 and 2 are source and target, in the order AddListViewItem creates them; the
        /// id must already be listed.
        /// </summary>
        public void UpdateDefinitionView(Definition definition)
        {
            ListViewItem lvi = FindListViewItem(definition.Id);

            lvi.Text = definition.Name;
            lvi.SubItems[1].Text = Utility.GetECPluginLabel(definition.Source);
            lvi.SubItems[2].Text = Utility.GetECPluginLabel(definition.Target);
            lvi.Tag = definition;
        }

        public void LoadLayout()
        {
            Settings.LoadListViewColumnsWidths(this.Name, listView);
        }
        public void SaveLayout()
        {
            Settings.SaveListViewColumnsWidths(this.Name, listView);
        }

        #endregion

        #region private methods

        private ListViewItem AddListViewItem(Definition definition)
        {
            if (definition == null)
                throw new ArgumentNullException("definition");

            ListViewItem lvi = new ListViewItem(definition.Name);
            lvi.SubItems.Add(Utility.GetECPluginLabel(definition.Source));
            lvi.SubItems.Add(Utility.GetECPluginLabel(definition.Target));            
            lvi.Tag = definition;
            lvi.ImageIndex = 1;

            listView.Items.Add(lvi);
            return lvi;
        }

        /// <summary>
        /// Linear scan; every row's Tag must hold a Definition or the cast throws.
        /// </summary>
        private ListViewItem FindListViewItem(Guid definitionId)
        {
            foreach (ListViewItem item in listView.Items)
            {
                if (((Definition)item.Tag).Id == definitionId)
                    return item;
            }
            return null;
        }

        /// <summary>
        /// Rebuilt on each right-click so enabled states follow MainControl's current permissions.
        /// With no selection only contextMenuNew, holding just miNew, is shown.
        /// </summary>
        private void PreparecontextMenu()
        {
            miNew.Enabled = this.MainControl.AllowsCreateNewDefinition;
            miDelete.Enabled = this.MainControl.AllowsDeleteDefinition;
            miSave.Enabled = this.MainControl.AllowsSaveDefinition;
            miValidate.Enabled = this.MainControl.AllowsValidateDefinition;
            miExecute.Enabled = this.MainControl.AllowsValidateDefinition;
            miRunDifferencing.Enabled = this.MainControl.AllowsRunDifferencing;
            _curContextMenu = this.SelectedDefinition == null ? contextMenuNew : contextMenu;
        }

        #endregion

        #region events handlers

        private void listView_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.SelectedDefinitionChanged != null)
                this.SelectedDefinitionChanged(this, EventArgs.Empty);
        }

        /// <summary>
        /// An empty label or null (the edit was cancelled) is rejected here as well. Subscribers
        /// run before Definition.Name changes, so they still see the old name and can set
        /// CancelEdit to veto the new one.
        /// </summary>
        private void listView_AfterLabelEdit(object sender, LabelEditEventArgs e)
        {
            // the user clicked on the selected item in order to go to edit mode - don't change anything!
            if(e.Label == this.SelectedDefinition.Name || string.IsNullOrEmpty(e.Label))
            {
                e.CancelEdit = true;
                return;
            }

            // first - let outside world do stuff about it
            if (this.DefinitionNameUpdated != null)
                this.DefinitionNameUpdated(this, e);

            // Only a rename no subscriber cancelled reaches the Definition.
            if (!e.CancelEdit)
            {
                // then update internal Definition object
                this.SelectedDefinition.Name = e.Label;
            }
        }

        /// <summary>
        /// Double-clicking empty space leaves no selection, so nothing runs.
        /// </summary>
        private void listView_DoubleClick(object sender, EventArgs e)
        {
            // if user clicks inside an item - execute the exchange
            // (by the way, this also takes care of the case when the item is in edit mode)
            if (this.SelectedDefinition != null)
                this.MainControl.ExecuteExchange();
        }

        /// <summary>
        /// e.Location is relative to the list view, hence the conversion to screen coordinates
        /// before showing the menu.
        /// </summary>
        private void listView_MouseUp(object sender, MouseEventArgs e)
        {
            if (System.Windows.Forms.MouseButtons.Right == e.Button)
            {
                PreparecontextMenu();
                _curContextMenu.Show(this.listView.PointToScreen(e.Location));
            }
        }

        /// <summary>
        /// Reachable only from contextMenuNew, i.e. when nothing is selected.
        /// </summary>
        private void miNew_Click(object sender, EventArgs e)
        {
            this.MainControl.NewDefinition();
        }

        /// <summary>
        /// miDelete sits in contextMenu, which is shown only while a row is selected.
        /// </summary>
        private void miDelete_Click(object sender, EventArgs e)
        {
            this.MainControl.DeleteDefinition();
        }

        private void miSave_Click(object sender, EventArgs e)
        {
            this.MainControl.SaveDefinition();
        }

        private void miValidate_Click(object sender, EventArgs e)
        {
            this.MainControl.ValidateDefinition();
        }

        private void miExecute_Click(object sender, EventArgs e)
        {
            this.MainControl.ExecuteExchange();
        }

        /// <summary>
        /// Same action as miDelete_Click, but it runs whatever AllowsDeleteDefinition says, since
        /// that flag only sets the menu item's Enabled.
        /// </summary>
        private void listView_KeyDown(object sender, KeyEventArgs e)
        {
            if (System.Windows.Forms.Keys.Delete == e.KeyCode && this.SelectedDefinition != null)
                this.MainControl.DeleteDefinition();
        }

        private void miRunDifferencing_Click(object sender, EventArgs e)
        {
            this.MainControl.RunDifferencing();
        }
        #endregion

        /// <summary>
        /// PreparecontextMenu never sets this item's Enabled, so it keeps whatever state
        /// InitializeComponent and the resources give it.
        /// </summary>
        private void createDefinitionCopyToolStripMenuItem_Click(object sender, EventArgs e)
        {
            this.MainControl.CreateDefinitionCopy();
        }
    }
}
