/*
 * Shows a modal editor for an index or a primary key, built around an IndexPropertiesEditor. The
 * editor's ValidChanged event keeps OK enabled only while the input is valid. OK writes the edits
 * to the index through SaveModifications, and Cancel closes without saving. The caption is chosen
 * from the runtime type of the index.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
  [CLSCompliant(false)]
  public class IndexEditorForm : Bentley.EC.DBStructure.Controls.DBStructForm
  {
    private System.Windows.Forms.Button OkBtn;
    private Bentley.EC.DBStructure.Controls.IndexPropertiesEditor m_IndexEditControl;
    private System.Windows.Forms.Button cancelBtn;
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;

    /// <summary>
    /// Creates an index editor.
    /// Index object's contents are NOT modified so long until the user presses the OK button.
    /// </summary>
    public IndexEditorForm(Index index)
    {
      InitializeComponent();
      // The handler is attached before the index is assigned, so validity changes raised during
      // loading already reach the OK button.
      m_IndexEditControl.ValidChanged += new ValidChangeHandler(this.m_IndexEditControl_ValidChanged);
      m_IndexEditControl.Index = index;
      // The anchor is set in code after the designer layout, so the editor stretches with the
      // dialog on all four sides.
      m_IndexEditControl.Anchor=(AnchorStyles.Bottom | AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right );
      // The default caption is replaced when the object is a PrimaryKey.
      Text = LocalizedStrings.NewIndex;
      if (index is PrimaryKey)
        Text = LocalizedStrings.NewPrimaryKey;
    }

    private void m_IndexEditControl_ValidChanged(object sender, string message)
    {
      OkBtn.Enabled = m_IndexEditControl.IsInputValid;
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
      if( disposing )
      {
        m_IndexEditControl.Index = null;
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
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IndexEditorForm));
      this.OkBtn = new System.Windows.Forms.Button();
      this.cancelBtn = new System.Windows.Forms.Button();
      this.m_IndexEditControl = new Bentley.EC.DBStructure.Controls.IndexPropertiesEditor();
      this.SuspendLayout();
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
      // m_IndexEditControl
      // 
      resources.ApplyResources(this.m_IndexEditControl, "m_IndexEditControl");
      this.m_IndexEditControl.Index = null;
      this.m_IndexEditControl.Name = "m_IndexEditControl";
      // 
      // IndexEditorForm
      // 
      this.AcceptButton = this.OkBtn;
      resources.ApplyResources(this, "$this");
      this.CancelButton = this.cancelBtn;
      this.Controls.Add(this.cancelBtn);
      this.Controls.Add(this.m_IndexEditControl);
      this.Controls.Add(this.OkBtn);
      this.MinimizeBox = false;
      this.Name = "IndexEditorForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.ResumeLayout(false);
    }

    private void OkBtn_Click(object sender, System.EventArgs e)
    {
      // Validity is not checked again here; the enabled state set by ValidChanged is the only gate
      // before SaveModifications runs.
      DialogResult = DialogResult.OK;
      m_IndexEditControl.SaveModifications();
      Close();
    }

    private void cancelBtn_Click(object sender, System.EventArgs e)
    {
      DialogResult = DialogResult.Cancel;
      // Passes a null control and message to the shared ErrorProviderWithNotification instance;
      // the index stays unchanged.
      ErrorProviderWithNotification.Instance.SetError(null,null);
      Close();
    }

    #endregion
  }
}
