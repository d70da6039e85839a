/*
 * Lets the user browse a collection of databases in a list, edit the selected one's name and
 * description in a side editor, and load, add or remove databases from the host's toolbar. Edit
 * must be called first: until then _collection is null and every toolbar handler returns at once.
 * A list selection change goes through OnSelectedItemsUpdated, which fills the editor when exactly
 * one item is selected, raises SelectionChanged and recomputes button state for the host through
 * ChangeToolbarButtonsState. Edits in the side editor are committed to the object when the editor
 * loses focus.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Data.SqlClient;

namespace Bentley.EC.DBStructure.Controls
{
	/// <summary>
	/// Control editor for databases. It consist of DatabasesList control and
	/// DatabaseInfo editor.
	/// </summary>
    [System.CLSCompliant(false)]
    public class DatabasesEditor : System.Windows.Forms.UserControl, IToolbarProvider
	{
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components;
        /// <summary>
        /// Delegate for the list's SelectedItemsUpdated event, created once in the constructor.
        /// </summary>
        private EventHandler selectedItemsUpdated;
        private DatabaseListControl databaseListControl;
        private NamedObjectEditControl databaseEditor;
        /// <summary>
        /// Collection being edited; it is shared with the list and with the editor's name
        /// validation, and stays null until Edit is called.
        /// </summary>
        private DatabaseCollection _collection;

        /// <summary>
        /// Raised by UpdateToolbarsButtonsState to tell the host which named buttons to enable.
        /// </summary>
        public event ChangeToolbarButtonsStateEventHandler ChangeToolbarButtonsState;

        public DatabasesEditor()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            selectedItemsUpdated = new EventHandler(OnSelectedItemsUpdated);
            // Subscribed after InitializeComponent because the list control exists only from then
            // on.
            databaseListControl.SelectedItemsUpdated += selectedItemsUpdated;
        }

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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DatabasesEditor));
            this.databaseListControl = new Bentley.EC.DBStructure.Controls.DatabaseListControl();
            this.databaseEditor = new Bentley.EC.DBStructure.Controls.NamedObjectEditControl();
            this.SuspendLayout();
            // 
            // databaseListControl
            // 
            resources.ApplyResources(this.databaseListControl, "databaseListControl");
            this.databaseListControl.Items = null;
            this.databaseListControl.Name = "databaseListControl";
            this.databaseListControl.NameEdit = false;
            this.databaseListControl.SelfDisableOnExternalErrors = true;
            // 
            // databaseEditor
            // 
            resources.ApplyResources(this.databaseEditor, "databaseEditor");
            this.databaseEditor.Name = "databaseEditor";
            this.databaseEditor.NamedObject = null;
            this.databaseEditor.ValidationCollection = null;
            this.databaseEditor.Leave += new System.EventHandler(this.namedObjectPropertiesEditor1_Leave);
            // 
            // DatabasesEditor
            // 
            this.Controls.Add(this.databaseEditor);
            this.Controls.Add(this.databaseListControl);
            this.Name = "DatabasesEditor";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);

        }
        #endregion


        #region IToolbarProvider Members

        /// <summary>
        /// Builds a new descriptor on each read; the three arrays are matched by position, so
        /// handler, name and image index at the same position describe one button and must stay in
        /// step.
        /// </summary>
        public PageChangedEventArgs PageChangedEventArgs
        {
            get
            {
                PageChangedEventArgs e = new PageChangedEventArgs();
                e.ClickEventHandlers = new EventHandler[] { 
                    new EventHandler (loadButtonClick),
                    new EventHandler (addButtonClick), 
                    new EventHandler (removeButtonClick) 
                };
                e.ButtonNames = new string[] { 
                    LocalizedStrings.Load, 
                    LocalizedStrings.Add, 
                    LocalizedStrings.Remove
                };
                e.ButtonImageIndexes = new int[]
                {
                    3,
                    4,
                    5
                };

                return e;
            }
        }

        /// <summary>
        /// The DBEditor dialog collects a connection string and description, and DBLoadForm fills
        /// newDb from that connection; the database joins the collection only if the load succeeds.
        /// </summary>
        private void loadButtonClick(Object sender, EventArgs ea)
        {
            if (_collection == null)
                return;
            //create new database, that will be loaded
            Database newDb = new Database("");
            string str = "";
            
            //invoke dialog for connection strings
            DBEditor dbEditor = new DBEditor(newDb, str, _collection);
            if (dbEditor.ShowDialog() == DialogResult.OK)
            {
                DBLoadForm loadForm = new DBLoadForm();
                try
                {
                    // Either catch shows a message and returns before the Add, so a failed load
                    // leaves the collection unchanged and skips the button refresh.
                    loadForm.LoadDatabase(newDb, dbEditor.ConnectionString);
                }
                catch (FailedToOpenConnectionException x)
                {
                    MessageBox.Show(x.Message, LocalizedStrings.IncorrectConnectionString,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                catch (Exception x)
                {
                    MessageBox.Show(String.Format(LocalizedStrings.ErrorHappenedWhileRetrievingDatabaseStructureSeeDetailedDescriptionBelow0, x.Message),
                        LocalizedStrings.Error,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);
                    return;
                }
                // Description and connection string are copied to the database only after a
                // successful load.
                newDb.Description = dbEditor.Description;
                newDb.ConnectionString = dbEditor.ConnectionString;
                _collection.Add(newDb);
            }

            UpdateToolbarsButtonsState();
        }


        /// <summary>
        /// Creates a database with an empty name and lets the user name it in a dialog validated
        /// against _collection; it is added only when the dialog returns OK.
        /// </summary>
        private void addButtonClick(Object sender, EventArgs ea)
        {
            if (_collection == null)
                return;
            Database newDb = new Database("");
            NamedObjectEditorForm form = new NamedObjectEditorForm(newDb);
            form.ValidationCollection = _collection;
            if (form.ShowDialog() == DialogResult.OK)
            {
                _collection.Add(newDb);
            }
            // A form shown with ShowDialog is not disposed on close, so it is disposed here
            // whether or not it was confirmed.
            form.Dispose();
            UpdateToolbarsButtonsState();
        }

        /// <summary>
        /// Each selected database is confirmed separately; declining one skips it and moves on to
        /// the next.
        /// </summary>
        private void removeButtonClick(Object sender, EventArgs ea)
        {
            if (_collection == null)
                return;
            foreach (NamedObject temp in databaseListControl.SelectedItems)
            {
                Database db = (Database)temp;
                if (MessageBox.Show(this, String.Format(LocalizedStrings.DoYouReallyWantToRemoveTheDatabase0, db.Name),
                    LocalizedStrings.Confirm, MessageBoxButtons.OKCancel,
                    MessageBoxIcon.Question)
                    == DialogResult.OK)
                {
                    //special handling of NamedObjectItem object before and after removing the object
                    databaseEditor.NamedObject = null;
                    _collection.Remove(db.Name);
                }
            }
            UpdateToolbarsButtonsState();
        }

        internal void UpdateToolbarsButtonsState()
        {
            // Remove and Save As share one flag: true only with a collection set, at least one
            // database and at least one selection; for example, 3 databases with nothing selected
            // gives false for both.
            bool enabled = (_collection != null) ? _collection.Count > 0 && databaseListControl.SelectedItems.Length != 0 : false;
            if (ChangeToolbarButtonsState != null)
            {
                ChangeToolbarButtonsState(this, new ChangeToolbarButtonsStateEventArgs(
                    new string[] {LocalizedStrings.Remove, LocalizedStrings.SaveAs}, 
                    new bool[] {enabled, enabled}));
            }
        }


        #endregion
        /// <summary>
        /// Points the list and the editor's validation at the same collection, then selects db; the
        /// editor follows once the list raises SelectedItemsUpdated.
        /// </summary>
        public void Edit(DatabaseCollection collection, Database db)
        {
            databaseListControl.Items = _collection = collection;
            databaseEditor.ValidationCollection = _collection;
            databaseListControl.SelectItem(db);

        }
        
        /// <summary>
        /// Raised only when the selection settles on exactly one item.
        /// </summary>
        public event NamedObjectEventHandler SelectionChanged;

        private void OnSelectedItemsUpdated (Object sender, EventArgs ea)
        {
            // With zero or several items selected the editor is emptied, so no edit is applied to
            // an ambiguous target.
            if(databaseListControl.SelectedItems.Length == 1)
            {
                // The as cast yields null for an item that is not a Database.
                databaseEditor.NamedObject = databaseListControl.SelectedItems[0] as Database;
                if (SelectionChanged != null)
                    SelectionChanged (this, new NamedObjectEventArgs(databaseEditor.NamedObject));

            }
            else
            {
                databaseEditor.NamedObject = null;
            }

            UpdateToolbarsButtonsState();
        }

        /// <summary>
        /// SaveModifications writes nothing back while the typed name fails validation.
        /// </summary>
        private void namedObjectPropertiesEditor1_Leave(object sender, EventArgs e)
        {
                databaseEditor.SaveModifications();
        }


    }
}
