/*
 * Edits an integer through a text box: the text is parsed on every change and again when focus
 * leaves, and unparsable text is replaced by the last accepted value. Setting Value rewrites the
 * text and raises ValueChanged even when the number is unchanged.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
  public class IntegerValueEditor : UserControl
  {
    private TextBox textBox;
    private IContainer components;

    private int _oldValue;
    private int _value;

    public IntegerValueEditor()
    {
      InitializeComponent();

      _value = _oldValue = 0;
    }

    protected override void Dispose(bool disposing)
    {
        if (disposing && (components != null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(IntegerValueEditor));
        this.textBox = new System.Windows.Forms.TextBox();
        this.SuspendLayout();
        // 
        // textBox
        // 
        resources.ApplyResources(this.textBox, "textBox");
        this.textBox.Name = "textBox";
        this.textBox.TextChanged += new System.EventHandler(this.textBox_TextChanged);
        this.textBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.textBox_KeyDown);
        this.textBox.Leave += new System.EventHandler(this.textBox_TextChanged);
        // 
        // IntegerValueEditor
        // 
        this.Controls.Add(this.textBox);
        this.Name = "IntegerValueEditor";
        resources.ApplyResources(this, "$this");
        this.ResumeLayout(false);
        this.PerformLayout();

    }

    private void textBox_TextChanged(object sender, EventArgs e)
    {
        // Example: with value 12, typing "12a" fails to parse, so Value is set back to 12 and the
        // text reverts to "12".
        _oldValue = _value;
        try
        {
            Value = int.Parse(textBox.Text);
        }
        catch (Exception)
        {
            Value = _oldValue;
        }
    }

    private void textBox_KeyDown(object sender, KeyEventArgs e)
    {
    }

    private event EventHandler _changed;
    public event EventHandler ValueChanged
    {
      add { _changed += value; }
      remove { _changed -= value; }
    }

    public int Value
    {
      get { return _value; }
      set
      {
        _value = value;
        textBox.Text = _value.ToString();
        if (_changed != null)
          _changed(this, new EventArgs());
      }
    }
  }
}
