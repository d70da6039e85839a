using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the tables of a database: the table list and the selected table's name and
    /// description.
    /// </summary>
    [CLSCompliant(false)]
    public class TablesEditor : UserControl, IToolbarProvider
    {
        private TableListControl tableListControl;
        private NamedObjectEditControl tableEditor;
        private TableCollection _tables;

        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        public event NamedObjectEventHandler SelectionChanged;

        public TablesEditor()
        {
            tableListControl = new TableListControl();
            tableEditor = new NamedObjectEditControl();
            SuspendLayout();
            tableListControl.Dock = DockStyle.Fill;
            tableListControl.NameEdit = false;
            tableListControl.SelfDisableOnExternalErrors = true;
            tableEditor.Dock = DockStyle.Bottom;
            Controls.Add(tableListControl);
            Controls.Add(tableEditor);
            ResumeLayout(false);
            tableListControl.SelectedItemsUpdated += new EventHandler(OnSelectedItemsUpdated);
            tableEditor.Leave += new EventHandler(tableEditor_Leave);
        }

        public void Edit(TableCollection tables, Table table)
        {
            tableListControl.Items = _tables = tables;
            tableEditor.ValidationCollection = _tables;
            tableListControl.SelectItem(table);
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
            if (_tables == null)
                return;
            Table table = new Table("");
            NamedObjectEditorForm form = new NamedObjectEditorForm(table);
            form.ValidationCollection = _tables;
            if (form.ShowDialog() == DialogResult.OK)
                _tables.Add(table);
            form.Dispose();
            UpdateToolbarButtonsState();
        }

        /// <summary>
        /// A table that other tables' foreign keys refer to is not removed; the keys are listed.
        /// </summary>
        private void removeButtonClick(object sender, EventArgs ea)
        {
            if (_tables == null)
                return;
            foreach (NamedObject temp in tableListControl.SelectedItems)
            {
                Table table = (Table)temp;
                if (MessageBox.Show(this, string.Format(LocalizedStrings.DoYouReallyWantToRemoveTheTable0, table.Name),
                    LocalizedStrings.Confirm, MessageBoxButtons.OKCancel, MessageBoxIcon.Question) != DialogResult.OK)
                    continue;
                string error = string.Format(LocalizedStrings.Table0CanTBeRemovedBecauseItIsReferencedByTheFollowingForeignKeys, table.Name);
                bool referenced = false;
                foreach (ForeignKey fk in table.ChildForeignKeys)
                {
                    if (fk.Table != table)
                    {
                        referenced = true;
                        error += string.Format(LocalizedStrings.ForeignKey0From1Table, fk.Name, fk.Table.Name);
                    }
                }
                if (referenced)
                {
                    MessageBox.Show(this, error + LocalizedStrings.RemoveOrModifyTheseForeignKeysAndTryAgain,
                        LocalizedStrings.Error, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    continue;
                }
                tableEditor.NamedObject = null;
                _tables.Remove(table.Name);
            }
            UpdateToolbarButtonsState();
        }

        private void UpdateToolbarButtonsState()
        {
            if (ChangeToolbarButtonsState != null)
                ChangeToolbarButtonsState(this, new ChangeToolbarButtonsStateEventArgs(
                    new string[] { LocalizedStrings.Add, LocalizedStrings.Remove },
                    new bool[] { _tables != null, _tables != null && tableListControl.SelectedItems.Length > 0 }));
        }

        private void OnSelectedItemsUpdated(object sender, EventArgs e)
        {
            if (tableListControl.SelectedItems.Length == 1)
            {
                tableEditor.NamedObject = tableListControl.SelectedItems[0];
                if (SelectionChanged != null)
                    SelectionChanged(this, new NamedObjectEventArgs(tableEditor.NamedObject));
            }
            else
                tableEditor.NamedObject = null;
            UpdateToolbarButtonsState();
        }

        private void tableEditor_Leave(object sender, EventArgs e)
        {
            tableEditor.SaveModifications();
        }
    }
}
