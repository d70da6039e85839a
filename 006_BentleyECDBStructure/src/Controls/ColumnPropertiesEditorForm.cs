using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
  /// <summary>
  /// Modal editor for one Column. Edits stay in the edit control until OK calls SaveModifications.
  /// </summary>
  [CLSCompliant(false)]
  public class ColumnPropertiesEditorForm : Bentley.EC.DBStructure.Controls.DBStructForm
  {
    /// <summary>
    /// Required designer variable.
    /// </summary>
    private System.ComponentModel.Container components = null;
    private Bentley.EC.DBStructure.Controls.ColumnEditControl columnEditControl;
    private System.Windows.Forms.Button CancelBtn;
    private System.Windows.Forms.Button OkBtn;
    private Column _column;
    /// <summary>
    /// Creates a new form, associated with given column object.
    /// The changed fields of the column object are, however, not
    /// modified until the OK button is pressed.
    /// </summary>
    public ColumnPropertiesEditorForm(Column col)
    {
      // Required for Win Form Designer support
      _column = col;
      InitializeComponent();
      // Subscribe before assigning the column, so any ValidChanged raised while the column loads
      // already sets the OK button state.
      columnEditControl.ValidChanged += new ValidChangeHandler(columnEditControl_ValidChanged);
      columnEditControl.Column = _column;
    }

    private void columnEditControl_ValidChanged(object sender, string message)
    {
      OkBtn.Enabled = columnEditControl.IsInputValid;
    }

    /// <summary>
    /// Returns the column copy object's reference.
    /// </summary>
    public Column Column
    {
      get{return _column;}
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing )
    {
      if( disposing )
      {
        // Detach the column from the edit control before the components are disposed.
        columnEditControl.Column = null;
        if( components != null )
          components.Dispose();
      }
      base.Dispose( disposing );
    }

    /// <summary>
    /// Required method for Designer support - do not modify
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ColumnPropertiesEditorForm));
      this.CancelBtn = new System.Windows.Forms.Button();
      this.OkBtn = new System.Windows.Forms.Button();
      this.columnEditControl = new Bentley.EC.DBStructure.Controls.ColumnEditControl();
      this.SuspendLayout();
      // 
      // CancelBtn
      // 
      resources.ApplyResources(this.CancelBtn, "CancelBtn");
      this.CancelBtn.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.CancelBtn.Name = "CancelBtn";
      this.CancelBtn.Click += new System.EventHandler(this.CancelBtn_Click);
      // 
      // OkBtn
      // 
      resources.ApplyResources(this.OkBtn, "OkBtn");
      this.OkBtn.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.OkBtn.Name = "OkBtn";
      this.OkBtn.Click += new System.EventHandler(this.OkBtn_Click);
      // 
      // columnEditControl
      // 
      resources.ApplyResources(this.columnEditControl, "columnEditControl");
      this.columnEditControl.Column = null;
      this.columnEditControl.Name = "columnEditControl";
      // 
      // ColumnPropertiesEditorForm
      // 
      this.AcceptButton = this.OkBtn;
      resources.ApplyResources(this, "$this");
      this.CancelButton = this.CancelBtn;
      this.Controls.Add(this.OkBtn);
      this.Controls.Add(this.CancelBtn);
      this.Controls.Add(this.columnEditControl);
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "ColumnPropertiesEditorForm";
      this.ShowIcon = false;
      this.ShowInTaskbar = false;
      this.ResumeLayout(false);
    }

    private void OkBtn_Click(object sender, System.EventArgs e)
    {
      // DialogResult is set before saving so the form closes with OK after the edits are written.
      DialogResult = DialogResult.OK;
      // This is the only place edits reach the column. Cancel never calls it, so the column stays
      // as it was.
      columnEditControl.SaveModifications();
      Close();
    }

    private void CancelBtn_Click(object sender, System.EventArgs e)
    {
      DialogResult = DialogResult.Cancel;
      ErrorProviderWithNotification.Instance.SetError(null,null);
      Close();
    }
  }
}
