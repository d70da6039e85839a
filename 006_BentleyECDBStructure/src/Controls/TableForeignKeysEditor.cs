using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the foreign keys of a table: the key list and the selected key's
    /// properties, saved when the editor is left.
    /// </summary>
    [CLSCompliant(false)]
    public class TableForeignKeysEditor : UserControl, IToolbarProvider
    {
        private ForeignKeyListControl foreignKeyListControl;
        private ForeignKeyEditControl foreignKeyEditor;
        private ForeignKeyCollection _foreignKeys;

        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        public event NamedObjectEventHandler SelectionChanged;

        public TableForeignKeysEditor()
        {
            foreignKeyListControl = new ForeignKeyListControl();
            foreignKeyEditor = new ForeignKeyEditControl();
            SuspendLayout();
            foreignKeyListControl.Dock = DockStyle.Fill;
            foreignKeyListControl.NameEdit = false;
            foreignKeyListControl.SelfDisableOnExternalErrors = true;
            foreignKeyEditor.Dock = DockStyle.Bottom;
            foreignKeyEditor.Height = 260;
            Controls.Add(foreignKeyListControl);
            Controls.Add(foreignKeyEditor);
            ResumeLayout(false);
            foreignKeyListControl.SelectedItemsUpdated += new EventHandler(OnSelectedItemsUpdated);
            foreignKeyEditor.Leave += new EventHandler(foreignKeyEditor_Leave);
        }

        public void Edit(ForeignKeyCollection foreignKeys, ForeignKey foreignKey)
        {
            foreignKeyListControl.Items = _foreignKeys = foreignKeys;
            foreignKeyListControl.SelectItem(foreignKey);
            UpdateToolbarButtonsState();
        }

        public PageChangedEventArgs PageChangedEventArgs
        {
            get
            {
                PageChangedEventArgs e = new PageChangedEventArgs();
                e.ClickEventHandlers = new EventHandler[] { new EventHandler(addButtonClick), new EventHandler(removeButtonClick) };
                e.ButtonNames = new string[] { LocalizedStrings.Add, LocalizedStrings.Remove };
                e.ButtonImageIndexes = new int[] { 7, 1 };
                return e;
            }
        }

        private void addButtonClick(object sender, EventArgs ea)
        {
            if (_foreignKeys == null || _foreignKeys.Table == null)
                return;
            Table table = _foreignKeys.Table;
            ForeignKey fk = new ForeignKey(null, table, table.Name + "_FK_" + (table.ForeignKeys.Count + 1));
            ForeignKeyEditorForm form = new ForeignKeyEditorForm(fk);
            if (form.ShowDialog() == DialogResult.OK)
                _foreignKeys.Add(fk);
            form.Dispose();
            UpdateToolbarButtonsState();
        }

        private void removeButtonClick(object sender, EventArgs ea)
        {
            if (_foreignKeys == null)
                return;
            foreach (NamedObject temp in foreignKeyListControl.SelectedItems)
            {
                if (MessageBox.Show(this, string.Format(LocalizedStrings.DoYouReallyWantToRemoveForeignKey0, temp.Name), LocalizedStrings.Confirm,
                    MessageBoxButtons.OKCancel, MessageBoxIcon.Question) == DialogResult.OK)
                {
                    foreignKeyEditor.ForeignKey = null;
                    _foreignKeys.Remove(temp.Name);
                }
            }
            UpdateToolbarButtonsState();
        }

        private void UpdateToolbarButtonsState()
        {
            if (ChangeToolbarButtonsState != null)
                ChangeToolbarButtonsState(this, new ChangeToolbarButtonsStateEventArgs(
                    new string[] { LocalizedStrings.Add, LocalizedStrings.Remove },
                    new bool[] { _foreignKeys != null, _foreignKeys != null && foreignKeyListControl.SelectedItems.Length > 0 }));
        }

        private void OnSelectedItemsUpdated(object sender, EventArgs e)
        {
            if (foreignKeyListControl.SelectedItems.Length == 1)
            {
                foreignKeyEditor.ForeignKey = foreignKeyListControl.SelectedItems[0] as ForeignKey;
                if (SelectionChanged != null)
                    SelectionChanged(this, new NamedObjectEventArgs(foreignKeyEditor.ForeignKey));
            }
            else
                foreignKeyEditor.ForeignKey = null;
            UpdateToolbarButtonsState();
        }

        private void foreignKeyEditor_Leave(object sender, EventArgs e)
        {
            if (foreignKeyEditor.IsInputValid)
                foreignKeyEditor.SaveModifications();
        }
    }
}
