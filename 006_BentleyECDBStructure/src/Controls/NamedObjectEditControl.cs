/*
 * Edits the name and description of one NamedObject through two text boxes, writing changes back
 * to the object as the user types. The name must be non-empty, unique within ValidationCollection
 * and, for tables and columns, not an SQL reserved word. Setting NamedObject either fills the
 * boxes or clears them; setting a non-null ValidationCollection checks the name again. Each check
 * shows its error through the shared ErrorProviderWithNotification on errorPic, updates
 * IsInputValid and raises ValidChanged when validity flips.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// message is the new error text, or null when the input has become valid.
    /// </summary>
    public delegate void ValidChangeHandler(object sender, string message);

    /// <summary>
    /// User control for editing NamedObject's properties.
    /// </summary>
    [System.CLSCompliant(false)]
    public class NamedObjectEditControl : System.Windows.Forms.UserControl
    {
        private System.Windows.Forms.Label label2;
        internal System.Windows.Forms.TextBox nameTB;
        internal System.Windows.Forms.TextBox descriptionTB;
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.Container components;
        private System.Windows.Forms.Label namedLabel;

        /// <summary>
        /// Object being edited; null disables the control and empties both boxes.
        /// </summary>
        private NamedObject _namedObject;
        private NamedObjectCollection _noCollection;
        private ErrorPicture errorPic;
        /// <summary>
        /// Starts false, so IsInputValid is false until a check passes.
        /// </summary>
        private bool _isValid;

        public event ValidChangeHandler ValidChanged;

        /// <summary>
        /// False only while FillTextBoxes loads an object's values, and while false the
        /// duplicate-name check is skipped.
        /// </summary>
        bool _ready = true;

        public NamedObjectEditControl()
        {
            // This call is required by the Windows.Forms Designer.
            InitializeComponent();

            nameTB.Focus();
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NamedObjectEditControl));
            this.namedLabel = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.nameTB = new System.Windows.Forms.TextBox();
            this.descriptionTB = new System.Windows.Forms.TextBox();
            this.errorPic = new Bentley.EC.DBStructure.Controls.ErrorPicture();
            this.SuspendLayout();
            // 
            // namedLabel
            // 
            this.namedLabel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            resources.ApplyResources(this.namedLabel, "namedLabel");
            this.namedLabel.Name = "namedLabel";
            // 
            // label2
            // 
            this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // nameTB
            // 
            resources.ApplyResources(this.nameTB, "nameTB");
            this.nameTB.ForeColor = System.Drawing.SystemColors.WindowText;
            this.nameTB.Name = "nameTB";
            this.nameTB.TextChanged += new System.EventHandler(this.nameTB_TextChanged);
            // 
            // descriptionTB
            // 
            resources.ApplyResources(this.descriptionTB, "descriptionTB");
            this.descriptionTB.Name = "descriptionTB";
            this.descriptionTB.TextChanged += new System.EventHandler(this.descriptionTB_TextChanged);
            // 
            // errorPic
            // 
            resources.ApplyResources(this.errorPic, "errorPic");
            this.errorPic.Message = null;
            this.errorPic.Name = "errorPic";
            // 
            // NamedObjectEditControl
            // 
            this.Controls.Add(this.errorPic);
            this.Controls.Add(this.descriptionTB);
            this.Controls.Add(this.nameTB);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.namedLabel);
            this.Name = "NamedObjectEditControl";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion

        public NamedObject NamedObject
        {
            get { return _namedObject; }
            // For a Table with a Database, that database's Tables replace any validation
            // collection set before.
            set
            {
                _namedObject = value;
                SetTextBoxesEnabled(value != null);
                if (value != null)
                {
                    // The fill validates against the previous collection first; the Table branch
                    // below then assigns its own collection, which validates again.
                    FillTextBoxes();

                    //by default assigning validationCollection that stores all
                    //objects of all owners. It is changed, when there is more specific
                    //validationcollection
                    if (_namedObject is Table && (_namedObject as Table).Database != null)
                    {
                        ValidationCollection = (_namedObject as Table).Database.Tables;
                    }
                }
                else
                {
                    ClearControls();
                }

            }
        }

        /// <summary>
        /// NamedObject's name should be validated against specified    collection
        /// </summary>
        public NamedObjectCollection ValidationCollection
        {
            get { return _noCollection; }
            // Assigning null keeps the current error state, since only a non-null collection
            // triggers a check.
            set 
            { 
                _noCollection = value;
                if (_noCollection != null)
                    CheckNameValid();
            }
        }

        public bool IsInputValid
        {
            get { return _isValid; }
        }

        #region Methods
        /// <summary>
        /// Assigns input values to corresponding object's properties.
        /// This method should be called when the user has finished input and
        /// wants to save changes.
        /// </summary>
        public void SaveModifications()
        {
            if (_namedObject == null)
                return;
            CheckNameValid();
            if (errorPic.Message != null)
                return;
            _namedObject.Name = this.nameTB.Text;
            _namedObject.Description = this.descriptionTB.Text;

        }

        private void SetTextBoxesEnabled(bool enabled)
        {
            // With UI.IsEditable false the control stays disabled whatever object is set.
            this.Enabled = (UI.IsEditable) ? enabled : false;                       
        }

        private void FillTextBoxes()
        {
            //disabling onchange events to be caused.
            _ready = false;
            // Setting Text raises nameTB_TextChanged, which writes the same name back to the
            // object.
            nameTB.Text = _namedObject.Name;
            descriptionTB.Text = _namedObject.Description;

            CheckNameValid();

            _ready = true;
        }

        private void ClearControls()
        {
            this.nameTB.Text = "";
            this.descriptionTB.Text = "";
            // Clears the shown error; _isValid and ValidChanged are left as they were.
            ErrorProviderWithNotification.Instance.SetError(errorPic, null);
        }

        #endregion
        #region Event Handlers

        private void nameTB_TextChanged(object sender, EventArgs e)
        {
            if (_namedObject == null) return;

            CheckNameValid();
            
            // The name reaches the object only while valid, so an invalid entry leaves the
            // object's last valid name in place.
            if (errorPic.Message == null && _namedObject != null)
                _namedObject.Name = this.nameTB.Text;

        }

        private void descriptionTB_TextChanged(object sender, EventArgs e)
        {
            // Descriptions are not validated and are written on every change.
            if (_namedObject != null)
                _namedObject.Description = this.descriptionTB.Text;
        }

        /// <summary>
        /// Rules are tried in order and the first failure wins; for example, an empty name reports
        /// NameCannotBeEmpty and the duplicate and reserved-word rules are not checked.
        /// </summary>
        private void CheckNameValid()
        {
            string message = null;
            if (_namedObject != null)
            {

                if (string.IsNullOrEmpty(nameTB.Text))
                {
                    message = LocalizedStrings.NameCannotBeEmpty;
                }
                else if (_noCollection != null && _noCollection.Contains(nameTB.Text) && _ready &&
                    _noCollection[nameTB.Text] != _namedObject)
                {
                    // The stored object is compared by reference, so an object keeping its own
                    // current name is not a duplicate of itself.
                    message = string.Format(LocalizedStrings.WithName1AlreadyExists, _namedObject.GetType().Name, nameTB.Text);
                }
                else if(_namedObject is Table || _namedObject is Column)
                {
                    //SQL reserved word is not allowed to be a name for Database table 
                    int index =  Array.IndexOf(Enum.GetNames(typeof(SQLReservedWord)), nameTB.Text.ToUpper());
                    if (index >= 0)
                        message = string.Format(LocalizedStrings.TableColumnNameIsNotAllowedToBeASQLReservedWord0, nameTB.Text.ToUpper());
                }
            }
            // A null message clears the error shown on errorPic.
            ErrorProviderWithNotification.Instance.SetError(errorPic, message);

            bool oldIsValid = _isValid;
            _isValid = message == null;
            // Fires only on a change, valid to invalid or back, not on every keystroke.
            if (oldIsValid != _isValid && ValidChanged != null)
            {
                ValidChanged(this, message);
            }

            
        }
        #endregion

    }
}
