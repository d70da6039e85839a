/*
 * A WinForms user control that collects the settings for a SQL database connection: a connection
 * string chosen through a database editor dialog, plus a schema, mapping and target application
 * chosen in an embedded mapping control. The Credentials property packs these four values into a
 * ConnectionInfo by field name and unpacks them again. Setting the connection string also writes a
 * location built from it into a location combo found through the parent chain, and that combo is
 * disabled on load. The box of custom mapping directories is filled on construction and refilled
 * after the directory form closes.
 */
using System;
using System.Windows.Forms;

using Bentley.EC.Controls;
using Bentley.EC.DBStructure.Controls;
using Bentley.EC.SchemaMapping;
using Bentley.ECSystem.Repository;

namespace Bentley.SQLECPlugin
    {
    public partial class BaseSqlDbAuthenticationControl : UserControl
        {
        /// <summary>
        /// Carries the database editor's expert mode from one dialog to the next; it starts false
        /// and is updated after every dialog, whether accepted or cancelled.
        /// </summary>
        private bool m_checkBoxFlag = false;

        #region Constructors
        public BaseSqlDbAuthenticationControl ()
            {
            InitializeComponent ();
            // Fills the directories box at once, so the current custom mapping paths show before
            // any browse.
            FillCustomPaths();
            }
        #endregion

        #region Overrides
        protected override void Dispose (bool disposing)
            {
            if (disposing && (components != null))
                {
                components.Dispose();
                }
            base.Dispose (disposing);
            }
        #endregion

        #region Public properties
        public string DBConnectionString
            {
            get { return textBoxConnectionString.Text; }
            set
                {
                // The location is set before the text box; if no location control can be found,
                // for example before the control has a grandparent, only the text box changes.
                LocationString = LocationBuilder.BuildLocation(value);
                textBoxConnectionString.Text = value;
                }
            }
        public string LocationString
            {
            get
                {
                Control control = GetLocationControl ();
                if (null != control)
                    return control.Text;
                return string.Empty;
                }
            set
                {
                Control control = GetLocationControl ();
                if (null != control)
                    control.Text = value;
                }
            }
        public string SchemaMapping
            {
            get { return openMappingControl.SelectedMapping; }
            set { openMappingControl.SelectedMapping = value; }
            }

        public string Schema
            {
            get { return openMappingControl.SelectedSchemaName; }
            set { openMappingControl.SelectedSchemaName = value; }
            }
        public string Application
            {
            get { return openMappingControl.SelectedTargetApplication; }
            set { openMappingControl.SelectedTargetApplication = value; }
            }


        public ConnectionInfo Credentials
            {
            get
                {
                // Fields are stored in the order Mapping, Schema, Application, ConnectionString;
                // the setter reads them back by name, so it does not depend on this order.
                ConnectionInfo info = new ConnectionInfo( 4 );
                info.Fields[0] = new ConnectionFieldInfo( "Mapping", SchemaMapping );
                info.Fields[1] = new ConnectionFieldInfo( "Schema", Schema );
                info.Fields[2] = new ConnectionFieldInfo( "Application", Application );
                info.Fields[3] = new ConnectionFieldInfo( "ConnectionString", DBConnectionString );
                return info;
                }
            set
                {

                // Null credentials leave every value unchanged. The connection string is applied
                // last, through its property, so the location is rebuilt as well.
                if (null != value)
                    {
                    Schema = value.GetFieldValue( "Schema");
                    Application = value.GetFieldValue( "Application");
                    SchemaMapping = value.GetFieldValue("Mapping");
                    DBConnectionString = value.GetFieldValue ("ConnectionString");
                    }
                }
            }
        #endregion

        #region Private implementation
        private Control GetLocationControl ()
            {
            // Takes the grandparent's first child and returns the LocationCombo of the first
            // LocationUserControl among that child's direct children; any missing link in this
            // chain yields null.
            if (null != this.Parent && null != this.Parent.Parent && this.Parent.Parent.Controls.Count > 0 && null != this.Parent.Parent.Controls[0])
                {
                Control control = this.Parent.Parent.Controls[0];
                foreach (Control child in control.Controls)
                    {
                    LocationUserControl locationCtrl = child as LocationUserControl;
                    if (null != locationCtrl)
                        return locationCtrl.LocationCombo;
                    }
                }
            return null;
            }

        #region Event handlers
        private void buttonBrowseDB_Click ( object sender, EventArgs e )
            {
            using (DBEditor dlg = new DBEditor(null, this.DBConnectionString, null, m_checkBoxFlag))
                {
                // The connection string is replaced only on OK, but the expert mode is kept after
                // either result.
                if (dlg.ShowDialog (this) == DialogResult.OK)
                    {
                    DBConnectionString = dlg.ConnectionString;
                    }
                m_checkBoxFlag = dlg.ExpertMode;
                }
            }

        private void AuthenticationControl_Load(object sender, EventArgs e)
            {
            Control controlToChange = GetLocationControl ();
            // Nothing is disabled if the location control cannot be found when the control loads.
            if (null != controlToChange)
                controlToChange.Enabled = false;
            }
        #endregion

        private void buttonBrowse_Click(object sender, EventArgs e)
            {

            CustomDirectoryForm form = new CustomDirectoryForm();
            if ( DialogResult.OK == form.ShowDialog() )
                {
                // The schemas list is reloaded only when the directory form returns OK, but the
                // directories box below is refilled in every case.
                openMappingControl.UpdateSchemasList();
                }
            FillCustomPaths();
            }

        private void FillCustomPaths()
            {
            // Each path is appended with a "; " separator, so two paths A and B show as "A; B; "
            // with a trailing separator; an empty array leaves the box empty.
            textBoxMappingDirectories.Text = "";
            string[] str = MappingManager.Instance.GetCustomMappingPaths();
            foreach ( string s in str )
                {
                this.textBoxMappingDirectories.Text += s + "; ";
                }
            }
        #endregion

        }
    }
