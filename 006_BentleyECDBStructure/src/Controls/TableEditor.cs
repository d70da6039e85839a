using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Container of the editor pages: shows the page for the object chosen in the tree and passes
    /// on the page's toolbar, toolbar state and selection.
    /// </summary>
    [CLSCompliant(false)]
    public class TableEditor : UserControl
    {
        private DatabaseCollection _databases;
        private Control _page;
        private DatabasesEditor _databasesEditor;
        private TablesEditor _tablesEditor;
        private TableColumnsEditor _columnsEditor;
        private TableIndexesEditor _indexesEditor;
        private TableForeignKeysEditor _foreignKeysEditor;

        public event PageChangedEventHandler PageChanged;
        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;
        public event NamedObjectEventHandler SelectionChanged;

        public TableEditor()
        {
            _databasesEditor = new DatabasesEditor();
            _tablesEditor = new TablesEditor();
            _columnsEditor = new TableColumnsEditor();
            _indexesEditor = new TableIndexesEditor();
            _foreignKeysEditor = new TableForeignKeysEditor();
            foreach (Control page in new Control[] { _databasesEditor, _tablesEditor, _columnsEditor, _indexesEditor, _foreignKeysEditor })
            {
                page.Dock = DockStyle.Fill;
                page.Visible = false;
                Controls.Add(page);
                IToolbarProvider provider = (IToolbarProvider)page;
                provider.ChangeToolbarButtonsState += new ChangeToolbarButtonsStateEventHandler(OnChangeToolbarButtonsState);
            }
            _databasesEditor.SelectionChanged += new NamedObjectEventHandler(OnSelectionChanged);
            _tablesEditor.SelectionChanged += new NamedObjectEventHandler(OnSelectionChanged);
            _columnsEditor.SelectionChanged += new NamedObjectEventHandler(OnSelectionChanged);
            _indexesEditor.SelectionChanged += new NamedObjectEventHandler(OnSelectionChanged);
            _foreignKeysEditor.SelectionChanged += new NamedObjectEventHandler(OnSelectionChanged);
        }

        /// <summary>
        /// The databases the Databases page lists.
        /// </summary>
        public DatabaseCollection DatabaseCollection
        {
            get { return _databases; }
            set { _databases = value; }
        }

        /// <summary>
        /// Shows the page for a database, table, column, key or one of their collections.
        /// </summary>
        public void Edit(object tag)
        {
            Control page;
            if (tag is DatabaseCollection)
            {
                ShowPage(page = _databasesEditor);
                _databasesEditor.Edit((DatabaseCollection)tag, null);
            }
            else if (tag is Database)
            {
                ShowPage(page = _databasesEditor);
                _databasesEditor.Edit(_databases, (Database)tag);
            }
            else if (tag is TableCollection)
            {
                ShowPage(page = _tablesEditor);
                _tablesEditor.Edit((TableCollection)tag, null);
            }
            else if (tag is Table)
            {
                Table table = (Table)tag;
                ShowPage(page = _columnsEditor);
                _columnsEditor.Edit(table.Columns, null);
            }
            else if (tag is ColumnCollection)
            {
                ShowPage(page = _columnsEditor);
                _columnsEditor.Edit((ColumnCollection)tag, null);
            }
            else if (tag is Column)
            {
                Column column = (Column)tag;
                ShowPage(page = _columnsEditor);
                _columnsEditor.Edit(column.Table.Columns, column);
            }
            else if (tag is IndexCollection)
            {
                ShowPage(page = _indexesEditor);
                _indexesEditor.Edit((IndexCollection)tag, null);
            }
            else if (tag is Index)
            {
                Index index = (Index)tag;
                ShowPage(page = _indexesEditor);
                _indexesEditor.Edit(index is PrimaryKey ? index.Table.PrimaryKeys : index.Table.Indexes, index);
            }
            else if (tag is ForeignKeyCollection)
            {
                ShowPage(page = _foreignKeysEditor);
                _foreignKeysEditor.Edit((ForeignKeyCollection)tag, null);
            }
            else if (tag is ForeignKey)
            {
                ForeignKey foreignKey = (ForeignKey)tag;
                ShowPage(page = _foreignKeysEditor);
                _foreignKeysEditor.Edit(foreignKey.Table.ForeignKeys, foreignKey);
            }
            else
                throw new ArgumentException(string.Format(LocalizedStrings.Object0IsNotSupported, tag));
        }

        private void ShowPage(Control page)
        {
            if (_page == page)
                return;
            if (_page != null)
                _page.Visible = false;
            _page = page;
            _page.Visible = true;
            if (PageChanged != null)
                PageChanged(this, ((IToolbarProvider)page).PageChangedEventArgs);
        }

        private void OnChangeToolbarButtonsState(object sender, ChangeToolbarButtonsStateEventArgs args)
        {
            if (sender == _page && ChangeToolbarButtonsState != null)
                ChangeToolbarButtonsState(this, args);
        }

        private void OnSelectionChanged(object sender, NamedObjectEventArgs args)
        {
            if (sender == _page && SelectionChanged != null)
                SelectionChanged(this, args);
        }
    }
}
