/*
 * Shows a modal editor for one foreign key, built around a ForeignKeyEditControl. The control's
 * ValidChanged event keeps the OK button enabled only while the input is valid. On OK, validity is
 * checked again: invalid input shows the last validation message and keeps the dialog open, while
 * valid input is written back through SaveModifications. Cancel closes without saving.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
  [CLSCompliant(false)]
  public class ForeignKeyEditorForm : Bentley.EC.DBStructure.Controls.DBStructForm
  {
    private Bentley.EC.DBStructure.Controls.ForeignKeyEditControl m_ForeignKeyEditEditor1;
    private System.Windows.Forms.Button OkBtn;
    private System.Windows.Forms.Button cancelBtn;
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    /// <summary>
    /// Creates a Foreign Key editor dialog.
    /// Contents of the ForeignKey editor fields are NOT modified so long until
    /// the user presses OK button.
    /// </summary>
    public ForeignKeyEditorForm(ForeignKey foreignKey)
    {
      InitializeComponent();
      // The handler is attached before the foreign key is assigned, so a ValidChanged raised while
      // the control loads already updates the OK button.
      m_ForeignKeyEditEditor1.ValidChanged += new ValidChangeHandler(m_ForeignKeyEditEditor1_ValidChanged);
      m_ForeignKeyEditEditor1.ForeignKey = foreignKey;
    }

    private void m_ForeignKeyEditEditor1_ValidChanged(object sender, string message)
    {
      OkBtn.Enabled = m_ForeignKeyEditEditor1.IsInputValid;
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
      if( disposing )
      {
        // Detaches the foreign key from the edit control before the form's components are
        // disposed.
        m_ForeignKeyEditEditor1.ForeignKey = null;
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
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ForeignKeyEditorForm));
      this.m_ForeignKeyEditEditor1 = new Bentley.EC.DBStructure.Controls.ForeignKeyEditControl();
      this.OkBtn = new System.Windows.Forms.Button();
      this.cancelBtn = new System.Windows.Forms.Button();
      this.SuspendLayout();
      // 
      // m_ForeignKeyEditEditor1
      // 
      resources.ApplyResources(this.m_ForeignKeyEditEditor1, "m_ForeignKeyEditEditor1");
      this.m_ForeignKeyEditEditor1.ForeignKey = null;
      this.m_ForeignKeyEditEditor1.Name = "m_ForeignKeyEditEditor1";
      // 
      // OkBtn
      // 
      resources.ApplyResources(this.OkBtn, "OkBtn");
      this.OkBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.OkBtn.Name = "OkBtn";
      this.OkBtn.Click += new System.EventHandler(this.OkBtn_Click);
      // 
      // cancelBtn
      // 
      resources.ApplyResources(this.cancelBtn, "cancelBtn");
      this.cancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.cancelBtn.Name = "cancelBtn";
      this.cancelBtn.Click += new System.EventHandler(this.cancelBtn_Click);
      // 
      // ForeignKeyEditorForm
      // 
      this.AcceptButton = this.OkBtn;
      resources.ApplyResources(this, "$this");
      this.CancelButton = this.cancelBtn;
      this.Controls.Add(this.cancelBtn);
      this.Controls.Add(this.OkBtn);
      this.Controls.Add(this.m_ForeignKeyEditEditor1);
      this.MinimizeBox = false;
      this.Name = "ForeignKeyEditorForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.ResumeLayout(false);
    }

    private void OkBtn_Click(object sender, System.EventArgs e)
    {
      // The button's designer DialogResult would close the form; setting None below keeps it open
      // while the error is shown.
      if (!m_ForeignKeyEditEditor1.IsInputValid)
      {
        MessageBox.Show
          (
          this,
          m_ForeignKeyEditEditor1.LastValidationErrorMessage,
          Bentley.EC.DBStructure.LocalizedStrings.ForeignKeyIsMalformed,
          MessageBoxButtons.OK,
          MessageBoxIcon.Error
          );
        DialogResult = DialogResult.None;
      }
      else
      {
        // The edits reach the ForeignKey object only here, before the form closes.
        m_ForeignKeyEditEditor1.SaveModifications();
        DialogResult = DialogResult.OK;
        Close();
      }
    }

    private void cancelBtn_Click(object sender, System.EventArgs e)
    {
      DialogResult = DialogResult.Cancel;
      // Passes a null control and message to the shared ErrorProviderWithNotification instance; no
      // changes are saved on this path.
      ErrorProviderWithNotification.Instance.SetError(null,null);
      Close();
    }

    #endregion
  }
}
