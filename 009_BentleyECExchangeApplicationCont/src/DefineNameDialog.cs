/*
 * A modal form that asks the user for a name for an item of a given type. The constructor puts the
 * type into the caption and label text and fills the text box with a starting name. A validation
 * handler stops focus from leaving the box while it is empty.
 */
namespace Bentley.ECExchangeApplication.Controls
{
    using System;
    using System.Windows.Forms;
    using System.ComponentModel;
    using System.Globalization;

    /// <summary>
    /// Summary description for DefineNameDialog.
    /// </summary>
    public class DefineNameDialog : System.Windows.Forms.Form
    {
        private Container       components = null;
        private Button          buttonOK;
        private TextBox         textBoxName;
        private Label           labelName;
        private Button          buttonCancel;

        /// <summary>
        /// Constructor.
        /// </summary>
        public DefineNameDialog(string itemType, string itemName)
        {
            // A null or empty type is rejected before any control is built, because the type is
            // put into the caption and label text.
            if (string.IsNullOrEmpty(itemType))
            {
                throw new ArgumentException("itemType");
            }

            InitializeComponent();

            // The caption and label loaded from resources are used as format strings: a caption of
            // "Define {0}" with itemType "Group" becomes "Define Group".
            this.Text = string.Format(CultureInfo.InvariantCulture, this.Text, itemType);
            this.labelName.Text = string.Format(CultureInfo.InvariantCulture, this.labelName.Text, itemType);
            this.ItemName = itemName;
        }

        public string ItemName
        {
            get 
            {
                return this.textBoxName.Text;
            }
            set
            {
                this.textBoxName.Text = value;
            }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing && components != null )
            {
                components.Dispose();
            }
            base.Dispose( disposing );
        }

        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DefineNameDialog));
            labelName = new Label();
            textBoxName = new TextBox();
            buttonOK = new Button();
            buttonCancel = new Button();
            this.SuspendLayout();
            // 
            // labelName
            // 
            labelName.FlatStyle = FlatStyle.System;
            resources.ApplyResources(labelName, "labelName");
            labelName.Name = "labelName";
            // 
            // textBoxName.
            // 
            resources.ApplyResources(textBoxName, "textBoxName");
            textBoxName.Name = "textBoxName";
            this.textBoxName.Validating += new System.ComponentModel.CancelEventHandler(this.textBoxName_Validating);
            // 
            // buttonOK
            // 
            buttonOK.DialogResult = DialogResult.OK;
            resources.ApplyResources(buttonOK, "buttonOK");
            buttonOK.Name = "buttonOK";
            // 
            // buttonCancel
            // 
            buttonCancel.DialogResult = DialogResult.Cancel;
            resources.ApplyResources(buttonCancel, "buttonCancel");
            buttonCancel.Name = "buttonCancel";
            buttonCancel.CausesValidation = false;
            this.AcceptButton = this.buttonOK;
            resources.ApplyResources(this, "$this");
            this.CancelButton = this.buttonCancel;
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.textBoxName);
            this.Controls.Add(this.labelName);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            this.Name = "DefineNameDialog";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private void textBoxName_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // Setting Cancel while the box is empty keeps focus in it. The Cancel button has
            // CausesValidation turned off, so the dialog can still be dismissed.
            e.Cancel = string.IsNullOrEmpty(this.textBoxName.Text);
        }
    }
}
