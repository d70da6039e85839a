using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page shared by the tables, indexes and foreign keys pages: the object list, the
    /// selected object's editor below it (saved when the editor is left), and Add and Remove on
    /// the toolbar.
    /// </summary>
    [CLSCompliant(false)]
    public abstract class NamedObjectsEditor : UserControl, IToolbarProvider
    {
        private NamedObjectListControl _list;
        private NamedObjectCollection _items;
        private int _addImageIndex;

        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        public event NamedObjectEventHandler SelectionChanged;

        /// <summary>
        /// Lays out the list and the editor; called once by each page's constructor.
        /// </summary>
        protected void Build(NamedObjectListControl list, Control editor, int editorHeight, int addImageIndex)
        {
            _list = list;
            _addImageIndex = addImageIndex;
            SuspendLayout();
            list.Dock = DockStyle.Fill;
            list.NameEdit = false;
            list.SelfDisableOnExternalErrors = true;
            editor.Dock = DockStyle.Bottom;
            if (editorHeight > 0)
                editor.Height = editorHeight;
            Controls.Add(list);
            Controls.Add(editor);
            ResumeLayout(false);
            list.SelectedItemsUpdated += new EventHandler(OnSelectedItemsUpdated);
            editor.Leave += new EventHandler(editor_Leave);
        }

        /// <summary>
        /// The collection the page edits (already shown in the list) and the object to select.
        /// </summary>
        protected void EditItems(NamedObjectCollection items, NamedObject selected)
        {
            _items = items;
            _list.SelectItem(selected);
            UpdateToolbarButtonsState();
        }

        /// <summary>Shows a new object in its dialog and adds it on OK.</summary>
        protected abstract void AddNew();
        protected abstract string RemoveQuestion(NamedObject item);
        protected abstract void RemoveItem(string name);
        protected abstract void ShowSelected(NamedObject item);
        protected abstract void SaveSelected();

        /// <summary>Whether the object may go; a page that refuses tells the user why.</summary>
        protected virtual bool CanRemove(NamedObject item)
        {
            return true;
        }

        protected virtual bool CanAdd
        {
            get { return _items != null; }
        }

        public PageChangedEventArgs PageChangedEventArgs
        {
            get
            {
                PageChangedEventArgs e = new PageChangedEventArgs();
                e.ClickEventHandlers = new EventHandler[] { new EventHandler(addButtonClick), new EventHandler(removeButtonClick) };
                e.ButtonNames = new string[] { LocalizedStrings.Add, LocalizedStrings.Remove };
                e.ButtonImageIndexes = new int[] { _addImageIndex, 1 };
                return e;
            }
        }

        private void addButtonClick(object sender, EventArgs ea)
        {
            if (_items == null)
                return;
            AddNew();
            UpdateToolbarButtonsState();
        }

        private void removeButtonClick(object sender, EventArgs ea)
        {
            if (_items == null)
                return;
            foreach (NamedObject temp in _list.SelectedItems)
            {
                if (MessageBox.Show(this, RemoveQuestion(temp), LocalizedStrings.Confirm,
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK && CanRemove(temp))
                {
                    ShowSelected(null);
                    RemoveItem(temp.Name);
                }
            }
            UpdateToolbarButtonsState();
        }

        private void UpdateToolbarButtonsState()
        {
            if (ChangeToolbarButtonsState != null)
                ChangeToolbarButtonsState(this, new ChangeToolbarButtonsStateEventArgs(
                    new string[] { LocalizedStrings.Add, LocalizedStrings.Remove },
                    new bool[] { CanAdd, _items != null && _list.SelectedItems.Length > 0 }));
        }

        private void OnSelectedItemsUpdated(object sender, EventArgs e)
        {
            if (_list.SelectedItems.Length == 1)
            {
                ShowSelected(_list.SelectedItems[0]);
                if (SelectionChanged != null)
                    SelectionChanged(this, new NamedObjectEventArgs(_list.SelectedItems[0]));
            }
            else
                ShowSelected(null);
            UpdateToolbarButtonsState();
        }

        private void editor_Leave(object sender, EventArgs e)
        {
            SaveSelected();
        }
    }
}
