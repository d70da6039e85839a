/*
 * Edits a database's name and its connection string in one dialog. The user picks a provider in a
 * combo box, and each provider gets its own wrapped connection string builder, kept in
 * m_wrappedBuilders so that switching providers back and forth keeps earlier edits. The property
 * grid shows either the wrapper (simple mode) or the raw builder (expert mode). The OK button
 * stays enabled only while the name is valid and the mandatory source fields are filled in.
 * Pressing OK still opens a test connection, and the dialog stays open if that fails. The finished
 * string is read through ConnectionString, which adds a provider hint.
 */
using System;
using System.ComponentModel;
using System.Data.SqlClient;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Data.Common;

namespace Bentley.EC.DBStructure.Controls
{
  [CLSCompliant(false)]
  public class DBEditor : Bentley.EC.DBStructure.Controls.DBStructForm
  {
    private Bentley.EC.DBStructure.Controls.NamedObjectEditControl namedObjectEditControl;
    /// <summary>
    /// Its SelectedObject is replaced whenever the provider or the expert check box changes, so it
    /// always edits the builder currently held in m_wrappedConnectionStringBuilder.
    /// </summary>
    private PropertyGrid propertyGridConnection;
    private ComboBox comboBoxConnectionType;
    private Button buttonOK;
    private Button buttonCancel;
    private Button buttonTest;
    private CheckBox checkBoxExpertMode;
    private Label labelConnection;
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    /// <summary>
    /// Instance of a ConnectionStringBuilder.
    /// </summary>
    private IConnectionStringBuilderWrapper m_wrappedConnectionStringBuilder = null;

    /// <summary>
    /// Flag indicating which of both connection string builder view styles should be displayed.
    /// </summary>
    public bool ExpertMode
    {
        // Reads the check box directly; the provider handler forces it to false for providers
        // whose name contains "Access", so it is false there.
        get
        {
            return checkBoxExpertMode.Checked;
        }
    }

    /// <summary>
    /// Null when the dialog edits only a connection string; the constructor then hides the name
    /// controls.
    /// </summary>
    private Database m_database = null;
    /// <summary>
    /// The database object being edited.
    /// Null, if no object has been specified.
    /// </summary>
    public Database Database
    {
      get { return m_database; }
    }

    /// <summary>
    /// Returns the connection string as entered in editor.
    /// </summary>
    public string ConnectionString
    {
        // Uses the raw builder's string, which carries no hint. The provider hint added here is
        // what the constructor later reads back with DetermineProviderName and strips again with
        // RemoveHint.
        get
        {
            string connectionString = this.m_wrappedConnectionStringBuilder.WrappedBuilder.ConnectionString;
            string providerName = comboBoxConnectionType.SelectedItem.ToString();

            return DbProviderManager.Instance.AppendHint(connectionString, providerName);
        }
    }

    /// <summary>
    /// Holds all instances of a wrapped connection string builders.
    /// </summary>
    private Dictionary<string, IConnectionStringBuilderWrapper> m_wrappedBuilders = new Dictionary<string, IConnectionStringBuilderWrapper>();

    /// <summary>
    /// Returns the description text entered by the user.
    /// </summary>
    public string Description
    {
        // Reads the text box inside namedObjectEditControl directly, so the text is returned even
        // when that control is hidden because no database was given.
        get
        {
            return this.namedObjectEditControl.descriptionTB.Text;
        }
    }


    /// <summary>
    /// Initializes the database dialog.
    /// </summary>
    /// <param name="db">database object of current DBStructure.</param>
    /// <param name="connectionString">connection string of the current DBStructure.</param>
    /// <param name="dbs">database objects.</param>
    /// <param name="expertMode">initial modus of the dialog.</param>
    public DBEditor(Database db, string connectionString, DatabaseCollection dbs, bool expertMode)
    {

      // Checked is set before CheckedChanged is hooked, so this assignment does not touch the
      // grid; the grid first gets its object when the provider selection below fires
      // SelectedIndexChanged.
      InitializeComponent();
      checkBoxExpertMode.Checked = expertMode;
      checkBoxExpertMode.CheckedChanged += new EventHandler(this.checkBoxExpertView_CheckedChanged);

      m_database = db;
      namedObjectEditControl.NamedObject = m_database;
      // The entered name is validated against this collection.
      namedObjectEditControl.ValidationCollection = dbs;
      namedObjectEditControl.Enabled = true;

      if (db == null) 
      {
        //hide db-name controls
        namedObjectEditControl.Visible = false;
        // Moves each control below the hidden name editor up by that editor's height, and the grid
        // grows by the same amount so no gap remains. For example, with a height of 40, each
        // control moves up 40 pixels and the grid becomes 40 pixels taller.
        labelConnection.Top -= namedObjectEditControl.Height;
        comboBoxConnectionType.Top -= namedObjectEditControl.Height;
        checkBoxExpertMode.Top -= namedObjectEditControl.Height;
        propertyGridConnection.Top -= namedObjectEditControl.Height;
        propertyGridConnection.Height += namedObjectEditControl.Height;
      }
      else 
      {
        // Name validity only feeds the OK button when there is a database name to edit.
        namedObjectEditControl.ValidChanged += new ValidChangeHandler(namedObjectEditControl_ValidChanged);
      }

      // The order of the provider keys decides which provider becomes the default below.
      foreach (string providerName in DbProviderManager.Instance.AvailableProviderFactories.Keys)
      {
        comboBoxConnectionType.Items.Add(providerName);
      }

      if (!string.IsNullOrEmpty(connectionString))
      {
          // set combobox
          string providerName = DbProviderManager.Instance.DetermineProviderName(connectionString);
          // Setting the selection fires comboBoxConnectionType_SelectedIndexChanged, which creates
          // or fetches the builder for this provider; the try block below depends on that builder.
          comboBoxConnectionType.SelectedItem = providerName;
      } else
      {
          // default to provider 1st in the list
          if (comboBoxConnectionType.Items.Count > 0) // we always should get something out of the system
              comboBoxConnectionType.SelectedIndex = 0;
      }

      // set content of propertygrid object
      string pureConnectionString;
      // Any exception from stripping the hint or from parsing the string is swallowed, so the
      // builder keeps its defaults and the dialog still opens.
      try
      {
          // strip hint away since some connectionstringbuilder may otherwise rescind ("Access")
          pureConnectionString = DbProviderManager.Instance.RemoveHint(connectionString);
          // The builder is null when no provider could be selected, and an empty string leaves the
          // builder's defaults in place.
          if (this.m_wrappedConnectionStringBuilder != null && !string.IsNullOrEmpty(pureConnectionString))
              this.m_wrappedConnectionStringBuilder.WrappedBuilder.ConnectionString = pureConnectionString;
      }
      catch
      {
          //in case the connection string is invalid, no exception should
          //be thrown
      }

      // Consideration about visible/invisible checkboxExpertMode was done in comboBoxConnectionType_SelectedIndexChanged,
      // therefore this method is called at the end of constructor.

      UpdateOkButtonState();

    }
        
    //associates this db editor without a db as an editor for an uninitialized database
    public DBEditor(Database db, string connectionString, DatabaseCollection dbs)
        : this(db, connectionString, dbs, false)
    {
    }

    /// <summary>
    /// Hooked only when a database is given, so the OK state follows every change in name validity.
    /// </summary>
    private void namedObjectEditControl_ValidChanged(object sender, string message)
    {
      UpdateOkButtonState();
    }

    private void UpdateOkButtonState()
    {
      // A hidden name editor (no database) never blocks OK.
      bool dbNameIsInvalid = namedObjectEditControl.Visible && !namedObjectEditControl.IsInputValid;
        // CheckMandatoryFields returns null when nothing is missing.
        bool connectionStringValid = CheckMandatoryFields() == null; 

      buttonOK.Enabled = !dbNameIsInvalid && connectionStringValid;
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
      if( disposing )
      {
        namedObjectEditControl.NamedObject = null;
        if (components != null) 
        {
          components.Dispose();
        }
      }
      base.Dispose( disposing );
    }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DBEditor));
            this.buttonOK = new System.Windows.Forms.Button();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.labelConnection = new System.Windows.Forms.Label();
            this.comboBoxConnectionType = new System.Windows.Forms.ComboBox();
            this.buttonTest = new System.Windows.Forms.Button();
            this.checkBoxExpertMode = new System.Windows.Forms.CheckBox();
            this.propertyGridConnection = new System.Windows.Forms.PropertyGrid();
            this.namedObjectEditControl = new Bentley.EC.DBStructure.Controls.NamedObjectEditControl();
            this.SuspendLayout();
            // 
            // buttonOK
            // 
            resources.ApplyResources(this.buttonOK, "buttonOK");
            this.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.Click += new System.EventHandler(this.buttonOK_Click);
            // 
            // buttonCancel
            // 
            resources.ApplyResources(this.buttonCancel, "buttonCancel");
            this.buttonCancel.CausesValidation = false;
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Name = "buttonCancel";
            // 
            // labelConnection
            // 
            resources.ApplyResources(this.labelConnection, "labelConnection");
            this.labelConnection.Name = "labelConnection";
            // 
            // comboBoxConnectionType
            // 
            resources.ApplyResources(this.comboBoxConnectionType, "comboBoxConnectionType");
            this.comboBoxConnectionType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxConnectionType.Name = "comboBoxConnectionType";
            this.comboBoxConnectionType.SelectedIndexChanged += new System.EventHandler(this.comboBoxConnectionType_SelectedIndexChanged);
            // 
            // buttonTest
            // 
            resources.ApplyResources(this.buttonTest, "buttonTest");
            this.buttonTest.Name = "buttonTest";
            this.buttonTest.Click += new System.EventHandler(this.buttonTest_Click);
            // 
            // checkBoxExpertMode
            // 
            resources.ApplyResources(this.checkBoxExpertMode, "checkBoxExpertMode");
            this.checkBoxExpertMode.Name = "checkBoxExpertMode";
            this.checkBoxExpertMode.UseVisualStyleBackColor = true;
            // 
            // propertyGridConnection
            // 
            resources.ApplyResources(this.propertyGridConnection, "propertyGridConnection");
            this.propertyGridConnection.Name = "propertyGridConnection";
            this.propertyGridConnection.PropertySort = System.Windows.Forms.PropertySort.Categorized;
            this.propertyGridConnection.PropertyValueChanged += new System.Windows.Forms.PropertyValueChangedEventHandler(this.propertyGridConnection_PropertyValueChanged);
            // 
            // namedObjectEditControl
            // 
            resources.ApplyResources(this.namedObjectEditControl, "namedObjectEditControl");
            this.namedObjectEditControl.Name = "namedObjectEditControl";
            this.namedObjectEditControl.NamedObject = null;
            this.namedObjectEditControl.ValidationCollection = null;
            // 
            // DBEditor
            // 
            this.AcceptButton = this.buttonOK;
            resources.ApplyResources(this, "$this");
            this.CancelButton = this.buttonCancel;
            this.Controls.Add(this.checkBoxExpertMode);
            this.Controls.Add(this.buttonTest);
            this.Controls.Add(this.comboBoxConnectionType);
            this.Controls.Add(this.propertyGridConnection);
            this.Controls.Add(this.namedObjectEditControl);
            this.Controls.Add(this.labelConnection);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.MinimizeBox = false;
            this.Name = "DBEditor";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        /// <summary>
        /// Runs for every provider change, including the ones set in the constructor.
        /// </summary>
        private void comboBoxConnectionType_SelectedIndexChanged(object sender, EventArgs e)
        {
            // update property grid
            string providerName = comboBoxConnectionType.SelectedItem.ToString();

            // Creates a builder only the first time a provider is chosen; later selections reuse
            // the cached one, so values typed earlier survive.
            if (!m_wrappedBuilders.ContainsKey(providerName))
                m_wrappedBuilders.Add(providerName, DbProviderManager.Instance.WrapConnectionStringBuilder(DbProviderManager.Instance.CreateConnectionStringBuilder(providerName), providerName));
            
            m_wrappedConnectionStringBuilder = m_wrappedBuilders[providerName];


            // expert and simple mode are equivalent in case of access, so let's hide the expert mode checkbox 
            // for this connection type
            if (providerName.Contains("Access"))
            {
                // Unchecking here can fire checkBoxExpertView_CheckedChanged; the direct call
                // below covers the case where Checked did not change.
                checkBoxExpertMode.Visible = false;
                checkBoxExpertMode.Checked = false;
            }
            else
            {
                checkBoxExpertMode.Visible = true;
            }

            // Called directly because replacing the builder does not change the check box, so
            // CheckedChanged would not fire and the grid would still show the previous provider's
            // builder.
            checkBoxExpertView_CheckedChanged(this, null); 
            UpdateOkButtonState();
        }

        private void checkBoxExpertView_CheckedChanged(object sender, EventArgs e)
        {
            // Expert mode exposes the raw connection string builder; simple mode shows the wrapper
            // around it.
            if (checkBoxExpertMode.Checked)
                propertyGridConnection.SelectedObject = m_wrappedConnectionStringBuilder.WrappedBuilder;
            else
                propertyGridConnection.SelectedObject = m_wrappedConnectionStringBuilder;
        }

        /// <summary>
        /// Returns a localized message naming the first key among "Data Source" and "Source" that
        /// the builder contains with an empty value. It returns null when neither key is present or
        /// both are set. For example, a builder holding "Data Source" with an empty string yields
        /// the message formatted with "Data Source".
        /// </summary>
        private string CheckMandatoryFields()
        {
            List<string> keys = new List<string>(new string[]{ "Data Source", "Source", });

            foreach (string key in keys)
            {
                if (m_wrappedConnectionStringBuilder.WrappedBuilder.ContainsKey(key))
                {
                    if (string.IsNullOrEmpty(m_wrappedConnectionStringBuilder.WrappedBuilder[key].ToString()))
                    {
                        return string.Format(Bentley.EC.DBStructure.LocalizedStrings.MandatoryField0IsNotSet, key);
                    }
                }
            }

            return null;
        }

        private void testConnection()
        {
            try
            {
                // The raw builder string is used here, so the provider hint is not part of what
                // the provider receives.
                string connectionString = this.m_wrappedConnectionStringBuilder.WrappedBuilder.ConnectionString;
                string providerName = comboBoxConnectionType.SelectedItem.ToString();
                DbConnection connection = DbProviderManager.Instance.CreateConnection(providerName);
                connection.ConnectionString = connectionString;
                connection.Open();
                connection.Close();
            }
            catch(Exception ex)
            {
                // Callers only use the message text of this exception.
                throw new Exception (ex.Message);
            }
        }

        /// <summary>
        /// buttonOK has DialogResult.OK in the designer, so a click would close the form unless
        /// this handler resets the result.
        /// </summary>
        private void buttonOK_Click(object sender, System.EventArgs e)
        {
            // ensure that connection is good
            // throw away result
            try
            {
                testConnection();
                DialogResult = DialogResult.OK; 
            }
            catch(Exception ex)
            {
                MessageBox.Show
                    (
                    this,
                    string.Format(Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestFailedConnectionString0ErrorMessage1, m_wrappedConnectionStringBuilder.WrappedBuilder.ConnectionString, ex.Message),
                    Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestFailed,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error
                    );
                // None cancels the close triggered by the button's own DialogResult, so the user
                // can correct the settings.
                DialogResult = DialogResult.None;
            }
            
        }

        /// <summary>
        /// The mandatory check comes before any connection attempt; a missing field shows a warning
        /// and skips the test.
        /// </summary>
        private void buttonTest_Click(object sender, EventArgs e)
        {
            // Captured before the test so the failure message shows the exact string that was
            // tried.
            string connectionString = this.m_wrappedConnectionStringBuilder.WrappedBuilder.ConnectionString;

            // check mandatory field
            string errorMessage = CheckMandatoryFields();
            if (errorMessage != null)
            {
                MessageBox.Show
                (
                    this,
                    errorMessage,
                    Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestFailed,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                );
                return;
            }

            // check if DS is ok
            try
            {
                testConnection();
                MessageBox.Show
                (
                    this,
                    Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestSucceeded,
                    Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestSucceededHeader,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information
                );
            }
            catch(Exception ex)
            {
                MessageBox.Show
                    (
                    this,
                    string.Format(Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestFailedConnectionString0ErrorMessage1, connectionString, ex.Message),
                    Bentley.EC.DBStructure.LocalizedStrings.ConnectionTestFailed,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning
                    );
            }
        }

        /// <summary>
        /// Every grid edit may empty or fill a mandatory field, so the OK state is recomputed
        /// first.
        /// </summary>
        private void propertyGridConnection_PropertyValueChanged(object s, PropertyValueChangedEventArgs e)
        {
            UpdateOkButtonState();

            // Setting Checked fires the CheckedChanged handler hooked in the constructor, which
            // switches the grid to the raw builder.
            if (e.ChangedItem.Label == "Provider")
              checkBoxExpertMode.Checked = true;

            //When the user selects a different provider the .NET will not update all properties, for instance
            //the sqlserver connectinstring will return all keys from all providers (.net calls this dynamic properties).
            //So the grid is refreshed every time a key is changed.
            propertyGridConnection.Refresh();
        }
    }
}
