using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the tables of a database: the table list and the selected table's name and
    /// description.
    /// </summary>
    [CLSCompliant(false)]
    public class TablesEditor : NamedObjectsEditor
    {
        private TableListControl tableListControl = new TableListControl();
        private NamedObjectEditControl tableEditor = new NamedObjectEditControl();
        private TableCollection _tables;

        public TablesEditor()
        {
            Build(tableListControl, tableEditor, 0, 0);
        }

        public void Edit(TableCollection tables, Table table)
        {
            tableListControl.Items = _tables = tables;
            tableEditor.ValidationCollection = _tables;
            EditItems(_tables, table);
        }

        protected override void AddNew()
        {
            Table table = new Table("");
            NamedObjectEditorForm form = new NamedObjectEditorForm(table);
            form.ValidationCollection = _tables;
            if (form.ShowDialog() == DialogResult.OK)
                _tables.Add(table);
            form.Dispose();
        }

        protected override string RemoveQuestion(NamedObject item)
        {
            return string.Format(LocalizedStrings.DoYouReallyWantToRemoveTheTable0, item.Name);
        }

        /// <summary>
        /// A table that other tables' foreign keys refer to is not removed; the keys are listed.
        /// </summary>
        protected override bool CanRemove(NamedObject item)
        {
            Table table = (Table)item;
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
                MessageBox.Show(this, error + LocalizedStrings.RemoveOrModifyTheseForeignKeysAndTryAgain,
                    LocalizedStrings.Error, MessageBoxButtons.OK, MessageBoxIcon.Error);
            return !referenced;
        }

        protected override void RemoveItem(string name)
        {
            _tables.Remove(name);
        }

        protected override void ShowSelected(NamedObject item)
        {
            tableEditor.NamedObject = item;
        }

        protected override void SaveSelected()
        {
            tableEditor.SaveModifications();
        }
    }
}
