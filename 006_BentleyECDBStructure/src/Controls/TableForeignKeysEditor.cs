using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the foreign keys of a table: the key list and the selected key's
    /// properties.
    /// </summary>
    [CLSCompliant(false)]
    public class TableForeignKeysEditor : NamedObjectsEditor
    {
        private ForeignKeyListControl foreignKeyListControl = new ForeignKeyListControl();
        private ForeignKeyEditControl foreignKeyEditor = new ForeignKeyEditControl();
        private ForeignKeyCollection _foreignKeys;

        public TableForeignKeysEditor()
        {
            Build(foreignKeyListControl, foreignKeyEditor, 260, 7);
        }

        public void Edit(ForeignKeyCollection foreignKeys, ForeignKey foreignKey)
        {
            foreignKeyListControl.Items = _foreignKeys = foreignKeys;
            EditItems(_foreignKeys, foreignKey);
        }

        protected override void AddNew()
        {
            Table table = _foreignKeys.Table;
            if (table == null)
                return;
            ForeignKey fk = new ForeignKey(null, table, table.Name + "_FK_" + (table.ForeignKeys.Count + 1));
            ForeignKeyEditorForm form = new ForeignKeyEditorForm(fk);
            if (form.ShowDialog() == DialogResult.OK)
                _foreignKeys.Add(fk);
            form.Dispose();
        }

        protected override string RemoveQuestion(NamedObject item)
        {
            return string.Format(LocalizedStrings.DoYouReallyWantToRemoveForeignKey0, item.Name);
        }

        protected override void RemoveItem(string name)
        {
            _foreignKeys.Remove(name);
        }

        protected override void ShowSelected(NamedObject item)
        {
            foreignKeyEditor.ForeignKey = item as ForeignKey;
        }

        protected override void SaveSelected()
        {
            if (foreignKeyEditor.IsInputValid)
                foreignKeyEditor.SaveModifications();
        }
    }
}
