/*
 * Shows a table's columns in a list with a column editor beside it, and gives the host toolbar
 * buttons to add or remove columns, set the primary key and create a foreign key from the selected
 * columns. Edit binds the collection; until then _columns is null and the handlers return at once.
 * A list selection change goes through OnSelectedColumnChanged, which shows a single selected
 * column in the editor, raises SelectionChanged and recomputes button state. A column is removed
 * only after confirmation and only if no primary key, index or foreign key uses it. The key
 * buttons build a key from the current selection and add it to the table only when its dialog
 * returns OK.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// User control for editing columns of the specified table.
    /// </summary>
    [System.CLSCompliant(false)]
    public class TableColumnsEditor : System.Windows.Forms.UserControl, IToolbarProvider
    {
        private ColumnListControl columnListControl;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components;
        /// <summary>
        /// Column collection being edited; null until Edit is called.
        /// </summary>
        private ColumnCollection _columns;
        private ColumnEditControl columnEditor;
        /// <summary>
        /// Delegate for the list's SelectedItemsUpdated event, created once in the constructor.
        /// </summary>
        private EventHandler selectedColumnChanged;

        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;

        public TableColumnsEditor()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            selectedColumnChanged = new EventHandler(OnSelectedColumnChanged);
            columnListControl.SelectedItemsUpdated += selectedColumnChanged;
        }

        /// <summary>
        /// Binding and selection come before the refresh so button state reflects the new
        /// collection and selection.
        /// </summary>
        public void Edit(ColumnCollection columns, Column selectedColumn)
        {
            columnListControl.Items = _columns = columns;
            columnListControl.SelectItem(selectedColumn);

            UpdateToolbarButtonsState();
        }

        /// <summary>
        /// Returns early without a subscriber; with one, _columns must already be set, since its
        /// Table is read below.
        /// </summary>
        private void UpdateToolbarButtonsState()
        {
            if (ChangeToolbarButtonsState == null)
            {
                return;
            }

            // The first two flags come only from whether anything is selected.
            bool isSelected = columnListControl.SelectedItems.Length > 0;


            bool selectedOneColumn = isSelected;

            //at these circumstances buttons are aviable:
            //1. Any column selected
            //2. DB exists
            //3. There are more than 1 non empty tables
            bool foreignKeyEnabled = isSelected && (_columns.Table != null && _columns.Table.Database != null);

            // The && chain above stops before the Database is read when Table or Database is null;
            // for example, 3 tables of which only 1 is non-empty keep Create FK disabled even with
            // columns selected.
            foreignKeyEnabled = foreignKeyEnabled && (_columns.Table.Database.Tables.Count > 1 && _columns.Table.Database.NumberOfNonEmptyTables > 1);

            // Invoking through a local copy keeps the call from hitting a field that becomes null
            // after the check.
            ChangeToolbarButtonsStateEventHandler del = ChangeToolbarButtonsState;

            // Names and flags are matched by position.
            del(this, new ChangeToolbarButtonsStateEventArgs(
                new string[] {LocalizedStrings.Remove, LocalizedStrings.SetPK, LocalizedStrings.CreateFK},
                new bool[] {isSelected, selectedOneColumn, foreignKeyEnabled}));
        }
        
        #region IToolbarProvider Members

        /// <summary>
        /// The third entry of each array is the separator: its handler is null and its name is "-".
        /// It must stay in place for the buttons after it to line up with their handlers and
        /// images.
        /// </summary>
        public PageChangedEventArgs PageChangedEventArgs
        {
            get
            {
                PageChangedEventArgs e = new PageChangedEventArgs();
                e.ClickEventHandlers = new EventHandler[] {
                    new EventHandler (toolbar_AddButtonClick),
                    new EventHandler (toolbar_RemoveButtonClick),
                    null,
                    new EventHandler (toolbar_CreatePkButtonClick),
                    new EventHandler (toolbar_CreateFKButtonClick)
                                                          };
                e.ButtonNames = new string[] {
                    LocalizedStrings.Add,                                               
                    LocalizedStrings.Remove,                                                
                    "-",                                                
                    LocalizedStrings.SetPK,                                                
                    LocalizedStrings.CreateFK
                                             };
                e.ButtonImageIndexes = new int[]
                {
                    0,
                    1,
                    0, /* empty image for separator */
                    2,
                    7
                };

                return e;
            }
        }

        /// <summary>
        /// The new column is bound to _columns.Table with an empty name; the dialog's Column is
        /// added only on OK.
        /// </summary>
        private void toolbar_AddButtonClick(Object sender, EventArgs ea)
        {
            if (_columns == null)
                return;
            ColumnPropertiesEditorForm form = new ColumnPropertiesEditorForm(new Column(_columns.Table, ""));
            if (form.ShowDialog() == DialogResult.OK)
            {
                _columns.Add(form.Column);
            }
            form.Dispose();
            UpdateToolbarButtonsState();

        }

        /// <summary>
        /// Each confirmed column is checked against the primary key, indexes and foreign keys, and
        /// every use found is appended to one message before anything is removed.
        /// </summary>
        private void toolbar_RemoveButtonClick(Object sender, EventArgs ea)
        {
            if (_columns == null)
                return;
            foreach (NamedObject temp in columnListControl.SelectedItems)
            {
                Column col = (Column)temp;
                if (MessageBox.Show(this, String.Format(LocalizedStrings.DoYouReallyWantToRemoveColumn0, col.Name),
                    LocalizedStrings.Confirm, MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Question)
                    == DialogResult.OK)
                {
                    bool errorExist = false;
                    string error = String.Format(LocalizedStrings.CanTRemoveColumn0BecauseItIsUsedByTheFollowingIndexesForeignKeys, col.Name);
                    // Example: a column in primary key T_PK and in index IX1 gets both lines in
                    // the message and stays in the table.
                    if (col.Table.PrimaryKey != null && col.Table.PrimaryKey.Columns.Contains(col.Name))
                    {
                        errorExist = true;
                        error += String.Format(LocalizedStrings.PrimaryKey0, col.Table.PrimaryKey.Name);
                    }
                    foreach (Index index in col.Table.Indexes)
                    {
                        if (index.Columns.Contains(col.Name))
                        {
                            errorExist = true;
                            error += String.Format(LocalizedStrings.Index0, index.Name);
                        }
                    }
                    foreach (ForeignKey fk in col.Table.ForeignKeys)
                    {
                        if (fk.Columns.Contains(col.Name) || fk.ParentColumns.Contains(col.Name))
                        {
                            errorExist = true;
                            error += String.Format(LocalizedStrings.ForeignKey0, fk.Name);
                        }
                    }
                    // Foreign keys in ChildForeignKeys are checked on both column lists too; their
                    // message also names each key's ParentTable.
                    foreach (ForeignKey fk in col.Table.ChildForeignKeys)
                    {
                        if (fk.Columns.Contains(col.Name) || fk.ParentColumns.Contains(col.Name))
                        {
                            errorExist = true;
                            error += String.Format(LocalizedStrings.ForeignKey0From1Table, fk.Name, fk.ParentTable.Name);
                        }
                    }
                    if (errorExist)
                    {
                        MessageBox.Show(this, error + LocalizedStrings.RemoveListedIndexesForeignKeysAndTryAgain,
                            LocalizedStrings.Error,
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else
                    {
                        //special handling of ColumnListItem object before and after removing the object
                        columnEditor.Column = null;
                        // Removal is by name, and only when no use was found.
                        _columns.Remove(col.Name);
                    }
                }
            }
            UpdateToolbarButtonsState();
        }

        /// <summary>
        /// Example: table Pipe without a primary key gets the key name Pipe_PK; a table that has
        /// one keeps that key's name.
        /// </summary>
        private void toolbar_CreatePkButtonClick(Object sender, EventArgs ea)
        {
            if (_columns == null || _columns.Table == null) return;
            Table table = _columns.Table;
            string pkName = (table.PrimaryKey == null) ? table.Name + "_PK" : table.PrimaryKey.Name;
            PrimaryKey pk = new PrimaryKey(table, pkName);
            foreach (NamedObject temp in columnListControl.SelectedItems)
            {
                Column col = (Column)temp;
                // Columns enter the key in selection order.
                pk.Columns.Add(col.Name);
            }
            IndexEditorForm form = new IndexEditorForm(pk);
            if (form.ShowDialog() == DialogResult.OK)
            {
                // The old key is removed by name before the new one is added, so only a confirmed
                // dialog replaces it and cancel keeps it.
                if (table.PrimaryKey != null)
                    table.PrimaryKeys.Remove(table.PrimaryKey.Name);
                table.PrimaryKeys.Add(pk);
            }
            form.Dispose();
        }
        private void toolbar_CreateFKButtonClick(Object sender, EventArgs ea)
        {
            if (_columns == null || _columns.Table == null) return;
            Table table = _columns.Table;

            // Example: table Pipe with 2 foreign keys proposes the name Pipe_FK_3 for the new key.
            ForeignKey fk = new ForeignKey(null, _columns.Table, table.Name + "_FK_" + (table.ForeignKeys.Count + 1));
            foreach (NamedObject temp in columnListControl.SelectedItems)
            {
                Column col = (Column)temp;
                fk.Columns.Add(col.Name);
            }
            ForeignKeyEditorForm form = new ForeignKeyEditorForm(fk);
            if (form.ShowDialog() == DialogResult.OK)
            {
                // The key joins the table only when the dialog returns OK; cancel leaves the table
                // unchanged.
                table.ForeignKeys.Add(fk);
            }
            form.Dispose();
        }

        #endregion

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                    components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TableColumnsEditor));
            this.columnListControl = new Bentley.EC.DBStructure.Controls.ColumnListControl();
            this.columnEditor = new Bentley.EC.DBStructure.Controls.ColumnEditControl();
            this.SuspendLayout();
            // 
            // columnListControl
            // 
            resources.ApplyResources(this.columnListControl, "columnListControl");
            this.columnListControl.Items = null;
            this.columnListControl.Name = "columnListControl";
            this.columnListControl.NameEdit = false;
            this.columnListControl.SelfDisableOnExternalErrors = true;
            // 
            // columnEditor
            // 
            resources.ApplyResources(this.columnEditor, "columnEditor");
            this.columnEditor.Column = null;
            this.columnEditor.Name = "columnEditor";
            // 
            // TableColumnsEditor
            // 
            this.Controls.Add(this.columnEditor);
            this.Controls.Add(this.columnListControl);
            this.Name = "TableColumnsEditor";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);

        }
        #endregion

        public event NamedObjectEventHandler SelectionChanged;
        /// <summary>
        /// With zero or several columns selected the editor is emptied and SelectionChanged is not
        /// raised, but the buttons are still refreshed.
        /// </summary>
        private void OnSelectedColumnChanged(Object sender, EventArgs e)
        {
            if (columnListControl.SelectedItems.Length == 1)
            {
                columnEditor.Column = columnListControl.SelectedItems[0] as Column;
                if (SelectionChanged != null)
                    SelectionChanged(this, new NamedObjectEventArgs(columnEditor.Column));
            }
            else
                columnEditor.Column = null;
            
            UpdateToolbarButtonsState();
        }


    }
}
