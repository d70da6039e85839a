using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the indexes, or the primary key, of a table: the key list and the selected
    /// key's properties, saved when the editor is left.
    /// </summary>
    [CLSCompliant(false)]
    public class TableIndexesEditor : UserControl, IToolbarProvider
    {
        private IndexListControl indexListControl;
        private IndexPropertiesEditor indexEditor;
        private IndexCollection _indexes;

        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        public event NamedObjectEventHandler SelectionChanged;

        public TableIndexesEditor()
        {
            indexListControl = new IndexListControl();
            indexEditor = new IndexPropertiesEditor();
            SuspendLayout();
            indexListControl.Dock = DockStyle.Fill;
            indexListControl.NameEdit = false;
            indexListControl.SelfDisableOnExternalErrors = true;
            indexEditor.Dock = DockStyle.Bottom;
            indexEditor.Height = 220;
            Controls.Add(indexListControl);
            Controls.Add(indexEditor);
            ResumeLayout(false);
            indexListControl.SelectedItemsUpdated += new EventHandler(OnSelectedItemsUpdated);
            indexEditor.Leave += new EventHandler(indexEditor_Leave);
        }

        public void Edit(IndexCollection indexes, Index index)
        {
            indexListControl.Items = _indexes = indexes;
            indexListControl.SelectItem(index);
            UpdateToolbarButtonsState();
        }

        public PageChangedEventArgs PageChangedEventArgs
        {
            get
            {
                PageChangedEventArgs e = new PageChangedEventArgs();
                e.ClickEventHandlers = new EventHandler[] { new EventHandler(addButtonClick), new EventHandler(removeButtonClick) };
                e.ButtonNames = new string[] { LocalizedStrings.Add, LocalizedStrings.Remove };
                e.ButtonImageIndexes = new int[] { 0, 1 };
                return e;
            }
        }

        private void addButtonClick(object sender, EventArgs ea)
        {
            if (_indexes == null || _indexes.Table == null)
                return;
            Table table = _indexes.Table;
            PrimaryKeyCollection primaryKeys = _indexes as PrimaryKeyCollection;
            Index index = primaryKeys != null ? new PrimaryKey(table, table.Name + "_PK")
                : new Index(table, table.Name + "_IDX_" + (_indexes.Count + 1));
            IndexEditorForm form = new IndexEditorForm(index);
            if (form.ShowDialog() == DialogResult.OK)
            {
                if (primaryKeys != null)
                    primaryKeys.Add((PrimaryKey)index);
                else
                    _indexes.Add(index);
            }
            form.Dispose();
            UpdateToolbarButtonsState();
        }

        private void removeButtonClick(object sender, EventArgs ea)
        {
            if (_indexes == null)
                return;
            foreach (NamedObject temp in indexListControl.SelectedItems)
            {
                string question = temp is PrimaryKey ? LocalizedStrings.DoYouReallyWantToRemovePrimaryKey0 : LocalizedStrings.DoYouReallyWantToRemoveIndex0;
                if (MessageBox.Show(this, string.Format(question, temp.Name), LocalizedStrings.Confirm,
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK)
                {
                    indexEditor.Index = null;
                    _indexes.Remove(temp.Name);
                }
            }
            UpdateToolbarButtonsState();
        }

        private void UpdateToolbarButtonsState()
        {
            // A table holds one primary key at most.
            bool canAdd = _indexes != null && !(_indexes is PrimaryKeyCollection && _indexes.Count > 0);
            if (ChangeToolbarButtonsState != null)
                ChangeToolbarButtonsState(this, new ChangeToolbarButtonsStateEventArgs(
                    new string[] { LocalizedStrings.Add, LocalizedStrings.Remove },
                    new bool[] { canAdd, _indexes != null && indexListControl.SelectedItems.Length > 0 }));
        }

        private void OnSelectedItemsUpdated(object sender, EventArgs e)
        {
            if (indexListControl.SelectedItems.Length == 1)
            {
                indexEditor.Index = indexListControl.SelectedItems[0] as Index;
                if (SelectionChanged != null)
                    SelectionChanged(this, new NamedObjectEventArgs(indexEditor.Index));
            }
            else
                indexEditor.Index = null;
            UpdateToolbarButtonsState();
        }

        private void indexEditor_Leave(object sender, EventArgs e)
        {
            if (indexEditor.IsInputValid)
                indexEditor.SaveModifications();
        }
    }
}
