/*
 * Lets a user drill down from a mapped schema to a target application to a mapping name, with each
 * list read from MappingManager.Instance. Selection cascades through combo events: the constructor
 * fills the schemas and selects the first one, which refills the applications and selects one,
 * which refills the mapping list and selects its last entry. Each step ends in
 * OnMappingSelectionChanged. If either combo ends up empty, UpdateControlState clears the lists
 * below it and disables the whole control. A double-click on a mapping raises OnMappingSelected,
 * and the host reads the choice back through the Selected* properties.
 */
using System;
using System.Collections.Specialized;
using System.Windows.Forms;

namespace Bentley.EC.SchemaMapping
{
    public class OpenMappingControl : System.Windows.Forms.UserControl
    {
        private System.Windows.Forms.Label labelSchema;
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components = null;
        private System.Windows.Forms.ComboBox comboBoxSchemas;
        private System.Windows.Forms.Label labelApplication;
        private System.Windows.Forms.ComboBox comboBoxApps;
        private System.Windows.Forms.ListView listViewMappings;
        private System.Windows.Forms.Label labelMappings;

        private System.Windows.Forms.ColumnHeader columnMappings;

        /// <summary>
        /// Returns String.Empty rather than null when nothing is selected. The setter selects the
        /// first item whose text matches exactly; with MultiSelect off, this replaces any earlier
        /// selection. An unknown name leaves the selection unchanged.
        /// </summary>
        public string SelectedMapping 
        {
            get 
            {   
                if (listViewMappings.SelectedItems.Count > 0)
                {
                    return listViewMappings.SelectedItems[0].Text;
                }
                return String.Empty;
            }
            set
            {
                foreach (ListViewItem item in this.listViewMappings.Items)
                {
                    if (item.Text == value)
                    {
                        item.Selected = true;
                        return;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a new collection on each call, in the combo's sorted order, so changes to it do
        /// not affect the combo.
        /// </summary>
        public StringCollection SchemaNames
        {
            get
            {
                return ComboItemsToStringCollection(this.comboBoxSchemas);
            }
        }

        public StringCollection TargetApplications
        {
            get
            {
                return ComboItemsToStringCollection(this.comboBoxApps);
            }
        }

        public string SelectedSchemaName
        {
            get
            {
                // Returns null when there is no selection, unlike SelectedMapping, which returns
                // String.Empty.
                if (comboBoxSchemas.Items.Count > 0 && comboBoxSchemas.SelectedItem != null)
                {
                    return comboBoxSchemas.SelectedItem.ToString();
                }
                return null;
            }
            set
            {
                if (value != null)
                {
                    comboBoxSchemas.SelectedItem = value;
                }
            }
        }

        public string SelectedTargetApplication
        {
            get
            {
                if (comboBoxApps.Items.Count > 0 && comboBoxApps.SelectedItem != null)
                {
                    return comboBoxApps.SelectedItem.ToString();
                }
                return null;
            }
            set
            {
                if (value != null)
                {
                    comboBoxApps.SelectedItem = value;
                }
            }
        }

        /// <summary>
        /// Do not allow selection of schemas and fix the list to show only one schema
        /// </summary>
        public bool FixedSchema
        {
            // Only toggles the combo's Enabled flag in reverse; its items are left as they are.
            get
            {
                return !comboBoxSchemas.Enabled;
            }
            set
            {
                comboBoxSchemas.Enabled = !value;
            }
        }

        /// <summary>
        /// Do not allow selection of target apps and fix the list to show only one app
        /// </summary>
        public bool FixedTargetApplication
        {
            get
            {
                return !comboBoxApps.Enabled;
            }
            set
            {
                comboBoxApps.Enabled =!value;
            }
        }

        /// <summary>
        /// Returns a fresh copy in the list view's ascending display order.
        /// </summary>
        public System.Collections.Specialized.StringCollection AvailableMappings
        {
            get
            {
                System.Collections.Specialized.StringCollection col = new StringCollection();
                foreach (ListViewItem item in this.listViewMappings.Items)
                {
                    col.Add(item.Text);
                }
                return col;
            }
        }

        /// <summary>
        /// Raised on a double-click, with the list view as sender rather than this control.
        /// </summary>
        public delegate void MappingSelected(object sender, System.EventArgs e);
        public event MappingSelected OnMappingSelected;

        /// <summary>
        /// Carries the current SelectedMapping, which is String.Empty whenever the list is empty or
        /// nothing is selected.
        /// </summary>
        public delegate void MappingSelectionChanged(object sender, SelectionChangedArgs e);
        public event MappingSelectionChanged OnMappingSelectionChanged;

        public OpenMappingControl()
        {
            InitializeComponent();
            // Runs the whole selection cascade during construction, so any exception from
            // MappingManager propagates out of the constructor.
            UpdateSchemasList();
        }

        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                if (components != null) 
                {
                    components.Dispose();
                }
            }
            base.Dispose( disposing );
        }

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(OpenMappingControl));
            this.labelSchema = new System.Windows.Forms.Label();
            this.comboBoxSchemas = new System.Windows.Forms.ComboBox();
            this.labelApplication = new System.Windows.Forms.Label();
            this.comboBoxApps = new System.Windows.Forms.ComboBox();
            this.listViewMappings = new System.Windows.Forms.ListView();
            this.columnMappings = new System.Windows.Forms.ColumnHeader();
            this.labelMappings = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // labelSchema
            // 
            resources.ApplyResources(this.labelSchema, "labelSchema");
            this.labelSchema.Name = "labelSchema";
            // 
            // comboBoxSchemas
            // 
            resources.ApplyResources(this.comboBoxSchemas, "comboBoxSchemas");
            this.comboBoxSchemas.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxSchemas.Name = "comboBoxSchemas";
            this.comboBoxSchemas.Sorted = true;
            this.comboBoxSchemas.SelectedIndexChanged += new System.EventHandler(this.comboBoxSchemas_SelectedIndexChanged);
            // 
            // labelApplication
            // 
            resources.ApplyResources(this.labelApplication, "labelApplication");
            this.labelApplication.Name = "labelApplication";
            // 
            // comboBoxApps
            // 
            resources.ApplyResources(this.comboBoxApps, "comboBoxApps");
            this.comboBoxApps.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxApps.Name = "comboBoxApps";
            this.comboBoxApps.Sorted = true;
            this.comboBoxApps.SelectedIndexChanged += new System.EventHandler(this.comboBoxApps_SelectedIndexChanged);
            // 
            // listViewMappings
            // 
            resources.ApplyResources(this.listViewMappings, "listViewMappings");
            this.listViewMappings.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnMappings});
            this.listViewMappings.FullRowSelect = true;
            this.listViewMappings.GridLines = true;
            this.listViewMappings.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None;
            this.listViewMappings.HideSelection = false;
            this.listViewMappings.MultiSelect = false;
            this.listViewMappings.Name = "listViewMappings";
            this.listViewMappings.Sorting = System.Windows.Forms.SortOrder.Ascending;
            this.listViewMappings.UseCompatibleStateImageBehavior = false;
            this.listViewMappings.View = System.Windows.Forms.View.Details;
            this.listViewMappings.SelectedIndexChanged += new System.EventHandler(this.listViewMappings_SelectedIndexChanged);
            this.listViewMappings.DoubleClick += new System.EventHandler(this.listViewMappings_DoubleClick);
            // 
            // columnMappings
            // 
            resources.ApplyResources(this.columnMappings, "columnMappings");
            // 
            // labelMappings
            // 
            resources.ApplyResources(this.labelMappings, "labelMappings");
            this.labelMappings.Name = "labelMappings";
            // 
            // OpenMappingControl
            // 
            this.Controls.Add(this.labelMappings);
            this.Controls.Add(this.listViewMappings);
            this.Controls.Add(this.comboBoxApps);
            this.Controls.Add(this.labelApplication);
            this.Controls.Add(this.comboBoxSchemas);
            this.Controls.Add(this.labelSchema);
            this.Name = "OpenMappingControl";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);

        }
        #endregion

        /// <summary>
        /// Returns the items on the combo as a string collection
        /// </summary>
        private static StringCollection ComboItemsToStringCollection(ComboBox comboBox)
        {
            StringCollection strings = new StringCollection();
            foreach(object item in comboBox.Items)
            {
                strings.Add(item.ToString());
            }
            return strings;
        }

        /// <summary>
        /// Fills a combo with all the strings in a string collection
        /// </summary>
        private static void FillComboFromStringCollection(ComboBox combo, StringCollection strings)
        {
            // Clears the combo before validating. A null or empty entry throws ArgumentException,
            // leaving the combo holding only the items added before it.
            combo.Items.Clear();
            
            foreach(string s in strings)
            {
                if (string.IsNullOrEmpty(s))
                {
                    throw new ArgumentException("strings");
                }
                else
                {
                    combo.Items.Add(s);
                }
            }
        }

        /// <summary>
        /// Populates the schema combo with items from the cached mapping information
        /// This method is public so that the containing application can call it
        /// when it knows that a mapping has been added
        /// </summary>
        public void UpdateSchemasList()
        {
            // The finally block makes UpdateControlState run even when the manager call or the
            // fill throws; the exception still propagates.
            try
            {
                StringCollection schemas = MappingManager.Instance.GetMappedSchemas();

                FillComboFromStringCollection(this.comboBoxSchemas, schemas);
                // Because the combo is Sorted, index 0 is the alphabetically first schema.
                // Selecting it raises SelectedIndexChanged, which triggers
                // UpdateTargetApplication.
                if (SchemaNames.Count > 0)
                {
                    SelectedSchemaName = SchemaNames[0];
                }
            }
            finally
            {
                UpdateControlState();
            }
        }

        /// <summary>
        /// Redisplays the mapping names associated with the current schema and target application
        /// This method is public so that the containing application can call it
        /// when it knows that a mapping has been added.
        /// </summary>
        public void UpdateMappingList()
        {
            ShowMappings(this.SelectedSchemaName, this.SelectedTargetApplication);
        }

       /// <summary>
        /// Populates the target application names.
        /// </summary>
        private void UpdateTargetApplication()
        {
            // Called before the try, so a failure here skips UpdateControlState. A null schema
            // name is passed to the manager as is.
            StringCollection apps = MappingManager.Instance.GetMappedTargetApplications(this.SelectedSchemaName);

            try
            {
                FillComboFromStringCollection(this.comboBoxApps, apps);
                if (apps.Count > 0)
                {
                    // Takes the first name in the manager's order, which need not be the first in
                    // the sorted combo. Selecting it raises SelectedIndexChanged and so refreshes
                    // the mapping list.
                    SelectedTargetApplication = apps[0];
                }
            }
            finally
            {
                UpdateControlState();
            }
        }

        /// <summary>
        /// Disable the control if lists are empty
        /// </summary>
        private void UpdateControlState()
        {
            // Disabling this control also disables its children. Once disabled, the user cannot
            // change a combo to recover, so only a later UpdateSchemasList call from the host can
            // re-enable it.
            if (comboBoxSchemas.Items.Count == 0 ||
                comboBoxApps.Items.Count == 0)
            {
                // With no schemas there can be no valid applications either, so the stale
                // application list is dropped as well.
                if (comboBoxSchemas.Items.Count == 0)
                    comboBoxApps.Items.Clear();
                listViewMappings.Items.Clear();
                this.Enabled = false;

                if (this.OnMappingSelectionChanged != null)
                {
                    // Tells the host the selection is now empty, since the list was cleared.
                    this.OnMappingSelectionChanged(this, new SelectionChangedArgs(this.SelectedMapping));
                }
            }
            else
            {
                this.Enabled = true;
            }
        }

        private void ShowMappings(string schema, string app)
        {
            listViewMappings.Items.Clear();

            // Schema or application may be null when its combo has no selection, and is passed
            // through unchanged.
            StringCollection col = MappingManager.Instance.GetMappings(schema, app);

            foreach(string mapping in col)
            {
                listViewMappings.Items.Add(mapping);
            }

            int count = listViewMappings.Items.Count;
            // An empty list produces no SelectedIndexChanged, so listeners are told here instead.
            if (count == 0)
            {
                if (this.OnMappingSelectionChanged != null)
                {
                    this.OnMappingSelectionChanged(this, new SelectionChangedArgs(this.SelectedMapping));
                }
            }
            else
            {
                // The list sorts ascending as items are added, so the last item is the
                // alphabetically greatest name. For example, with "A", "C" and "B", "C" is
                // selected, and its selection event notifies listeners.
                listViewMappings.Items[count - 1].Selected = true;
            }

        }



        /// <summary>
        /// Handles a change in the selected application
        /// </summary>
        private void comboBoxApps_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            UpdateMappingList();
        }

        /// <summary>
        /// Notifies any listening applications about the user doubleclicking on an item in the mapping list
        /// </summary>
        private void listViewMappings_DoubleClick(object sender, System.EventArgs e)
        {
            if (this.OnMappingSelected != null)
            {
                // Forwards the list view's sender and arguments, not this control.
                this.OnMappingSelected(sender, e);
            }
        }

        private void comboBoxSchemas_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            UpdateTargetApplication();
        }

        private void listViewMappings_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            if (this.OnMappingSelectionChanged != null)
            {
                // Also fires when an item is deselected, so listeners may receive String.Empty
                // between two selections.
                this.OnMappingSelectionChanged(sender, new SelectionChangedArgs(this.SelectedMapping));
            }
        }
    }
}
