using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Editor page for the indexes, or the primary key, of a table: the key list and the selected
    /// key's properties.
    /// </summary>
    [CLSCompliant(false)]
    public class TableIndexesEditor : NamedObjectsEditor
    {
        private IndexListControl indexListControl = new IndexListControl();
        private IndexPropertiesEditor indexEditor = new IndexPropertiesEditor();
        private IndexCollection _indexes;

        public TableIndexesEditor()
        {
            Build(indexListControl, indexEditor, 220, 0);
        }

        public void Edit(IndexCollection indexes, Index index)
        {
            indexListControl.Items = _indexes = indexes;
            EditItems(_indexes, index);
        }

        /// <summary>
        /// A table holds one primary key at most.
        /// </summary>
        protected override bool CanAdd
        {
            get { return _indexes != null && !(_indexes is PrimaryKeyCollection && _indexes.Count > 0); }
        }

        protected override void AddNew()
        {
            Table table = _indexes.Table;
            if (table == null)
                return;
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
        }

        protected override string RemoveQuestion(NamedObject item)
        {
            return string.Format(item is PrimaryKey ? LocalizedStrings.DoYouReallyWantToRemovePrimaryKey0
                : LocalizedStrings.DoYouReallyWantToRemoveIndex0, item.Name);
        }

        protected override void RemoveItem(string name)
        {
            _indexes.Remove(name);
        }

        protected override void ShowSelected(NamedObject item)
        {
            indexEditor.Index = item as Index;
        }

        protected override void SaveSelected()
        {
            if (indexEditor.IsInputValid)
                indexEditor.SaveModifications();
        }
    }
}
