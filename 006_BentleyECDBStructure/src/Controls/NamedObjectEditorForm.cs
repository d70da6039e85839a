using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
  /// <summary>
  /// Modal editor for a NamedObject such as a Database or Table. Edits stay in the edit control
  /// until OK calls SaveModifications.
  /// </summary>
  [CLSCompliant(false)]
  public class NamedObjectEditorForm : Bentley.EC.DBStructure.Controls.DBStructForm
  {
    private Bentley.EC.DBStructure.Controls.NamedObjectEditControl namedObjectPropertiesEditor1;
    private System.Windows.Forms.Button okBtn;
    private System.Windows.Forms.Button cancelBtn;
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    /// <summary>
    /// Creates an editor form for given named object.
    /// Note: changes in the NamedObject fields are NOT directly affected into NamedObject so long until the OK
    ///    button is pressed by the user.
    /// </summary>
    /// <param name="no">a NamedObject</param>
    public NamedObjectEditorForm(NamedObject no)
    {
      InitializeComponent();
      // Subscribe before assigning the object, so validity changes raised while it loads already
      // set the OK button state.
      namedObjectPropertiesEditor1.ValidChanged += new ValidChangeHandler(namedObjectPropertiesEditor1_ValidChanged);
      namedObjectPropertiesEditor1.NamedObject = no;
      // The title changes only for a Database or Table. Any other object, or null, keeps the title
      // from the resources.
      if (no is Database)
      {
        Text = LocalizedStrings.NewDatabase;
      }
      if (no is Table)
        Text = LocalizedStrings.NewTable;
    }

    private void namedObjectPropertiesEditor1_ValidChanged(object sender, string message)
    {
      okBtn.Enabled = namedObjectPropertiesEditor1.IsInputValid;
    }

    /// <summary>
    /// Sets a reference to NamedObjectCollection with which the name field of the named object shall not
    /// collide.
    /// </summary>
    public NamedObjectCollection ValidationCollection
    {
      // Write-only. The value is passed straight to the edit control, which checks the entered
      // name against this collection.
      set{namedObjectPropertiesEditor1.ValidationCollection = value;}
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
      if( disposing )
      {
        // Detach the named object from the edit control before the components are disposed.
        namedObjectPropertiesEditor1.NamedObject = null;
        if( components != null )
          components.Dispose();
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
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(NamedObjectEditorForm));
      this.namedObjectPropertiesEditor1 = new Bentley.EC.DBStructure.Controls.NamedObjectEditControl();
      this.okBtn = new System.Windows.Forms.Button();
      this.cancelBtn = new System.Windows.Forms.Button();
      this.SuspendLayout();
      // 
      // namedObjectPropertiesEditor1
      // 
      resources.ApplyResources(this.namedObjectPropertiesEditor1, "namedObjectPropertiesEditor1");
      this.namedObjectPropertiesEditor1.Name = "namedObjectPropertiesEditor1";
      this.namedObjectPropertiesEditor1.NamedObject = null;
      this.namedObjectPropertiesEditor1.ValidationCollection = null;
      // 
      // okBtn
      // 
      resources.ApplyResources(this.okBtn, "okBtn");
      this.okBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.okBtn.Name = "okBtn";
      this.okBtn.Click += new System.EventHandler(this.okBtn_Click);
      // 
      // cancelBtn
      // 
      resources.ApplyResources(this.cancelBtn, "cancelBtn");
      this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cancelBtn.Name = "cancelBtn";
      this.cancelBtn.Click += new System.EventHandler(this.cancelBtn_Click);
      // 
      // NamedObjectEditorForm
      // 
      this.AcceptButton = this.okBtn;
      resources.ApplyResources(this, "$this");
      this.CancelButton = this.cancelBtn;
      this.Controls.Add(this.cancelBtn);
      this.Controls.Add(this.okBtn);
      this.Controls.Add(this.namedObjectPropertiesEditor1);
      this.KeyPreview = true;
      this.MinimizeBox = false;
      this.Name = "NamedObjectEditorForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.ResumeLayout(false);
    }

    private void cancelBtn_Click(object sender, System.EventArgs e)
    {
      DialogResult = DialogResult.Cancel;
      ErrorProviderWithNotification.Instance.SetError(null,null);
      Close();
    }

    private void okBtn_Click(object sender, System.EventArgs e)
    {
      DialogResult = DialogResult.OK;
      // Edits reach the named object only here. Cancel never saves, so the object keeps its old
      // values.
      namedObjectPropertiesEditor1.SaveModifications();
      Close();
    }
    #endregion
  }
}
