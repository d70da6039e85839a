/*
 * Shows one property's initial and new values side by side in two read-only text boxes inside a
 * bordered tool window. Setting DiffManager decides which physical side shows which value by
 * pointing the _tbNew/_tbInitial and label aliases at the left or right controls, then copies the
 * value labels from the options. InitialValue and NewValue read and write through those aliases,
 * so DiffManager must be assigned first; even assigning null sets them, with the new value on the
 * right. On load, the property label is coloured as modified when both values are non-empty and
 * differ. Escape closes the window and resizing keeps the two value panels equal.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Bentley.UI.Controls.WinForms;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// This is the dialog we use for displaying details of the diff values
    /// in the side by side display mode.
    /// </summary>
    internal class DiffValueForm : Form
        {
        /// <summary>
        /// Supplies the orientation and value labels; read only when DiffManager is assigned.
        /// </summary>
        private DiffManager _manager;
        /// <summary>
        /// The four underscore fields are aliases, not separate controls; each points at
        /// tbLeft/tbRight or labelLeft/labelRight once DiffManager is set.
        /// </summary>
        private TextBox _tbInitial;
        private TextBox _tbNew;
        private Label _labelInitial;
        private Label _labelNew;
        private IContainer components;
        private TextBox tbLeft;
        private Label labelLeft;
        private Panel panelLeft;
        private Panel panelSeparator;
        private Panel panelRight;
        private Label labelRight;
        private TextBox tbRight;
        private Panel panelValues;
        private BorderedPanel border;
        private Panel panelHeader;
        private Label labelProperty;

        /// <summary>
        /// Create a DiffValueForm
        /// </summary>
        public DiffValueForm ()
            {
            InitializeComponent();
            }
        /// <summary>
        /// Gets or set the manager providing options
        /// </summary>
        public DiffManager DiffManager
            {
            get { return _manager; }
            set
                {
                _manager = value;
                
                // NewOnLeftInitialOnRight puts the new value on the left. Any other orientation,
                // or a null manager, puts the new value on the right and the initial value on the
                // left.
                if (_manager != null && _manager.Options.ValuesOrientation == ValuesOrientation.NewOnLeftInitialOnRight)
                    {
                    _tbNew = this.tbLeft;
                    _tbInitial = this.tbRight;
                    _labelNew = this.labelLeft;
                    _labelInitial = this.labelRight;
                    }
                else
                    {
                    _tbNew = this.tbRight;
                    _tbInitial = this.tbLeft;
                    _labelNew = this.labelRight;
                    _labelInitial = this.labelLeft;
                    }
                if (_manager != null)
                    {
                    // The source label heads the new-value box and the target label heads the
                    // initial-value box, so "new" means the source side here.
                    this._labelNew.Text = _manager.Options.SourceValueLabel;
                    this._labelInitial.Text = _manager.Options.TargetValueLabel;
                    }
                }
            }
        /// <summary>
        /// Gets ot set the class/instance
        /// </summary>
        public string Object
            {
            // Stored as the window title.
            get { return this.Text; }
            set { this.Text = value; }
            }
        /// <summary>
        /// Gets or sets the property name
        /// </summary>
        public string Property
            {
            get { return this.labelProperty.Text; }
            set { this.labelProperty.Text = value; }
            }
        /// <summary>
        /// Gets or sets the initial value shown in the side by side display
        /// </summary>
        public string InitialValue
            {
            get { return this._tbInitial.Text; }
            // Splits on line feed only, and each piece becomes one line of the box, so "x\ny"
            // shows as two lines.
            set { this._tbInitial.Lines = value.Split(new char[] { '\n' }); }
            }
        /// <summary>
        /// Gets or sets the new value shown in the side by side display
        /// </summary>
        public string NewValue
            {
            // Text read back uses the text box's own line breaks rather than the original '\n', so
            // it can differ from the value set. Both values pass through the same conversion,
            // which keeps the comparison in DiffValueForm_Load consistent.
            get { return this._tbNew.Text; }
            set { this._tbNew.Lines = value.Split(new char[] { '\n' }); }
            }

        private void DiffValueForm_Resize (object sender, EventArgs e)
            {
            // Gives the left panel half of the combined width. Example: left 300 and right 100
            // make left 200; integer division drops an odd pixel.
            this.panelLeft.Width = (this.panelRight.Width + this.panelLeft.Width) / 2;
            }
        private void DiffValueForm_KeyDown (object sender, KeyEventArgs e)
            {
            // Attached to the form and to both text boxes, because the focused read-only box
            // receives the key rather than the form.
            if (Keys.Escape == e.KeyCode)
                {
                this.Close();
                }
            }

        private void DiffValueForm_Load (object sender, EventArgs e)
            {
            // Uses the modified colour only when both values are non-empty and differ. A value
            // present on one side only, such as "" against "5", keeps the normal colour, as do
            // equal values.
            if ((NewValue != InitialValue) && (!string.IsNullOrEmpty(NewValue) && !string.IsNullOrEmpty(InitialValue)))
                {
                labelProperty.ForeColor = TextStyle.Modified.ForeColor;
                }
            else
                {
                labelProperty.ForeColor = TextStyle.Normal.ForeColor;
                }
            }

        /// <summary>
        /// Releases designer components only when disposing managed resources.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            if (disposing && components != null)
                {
                components.Dispose();
                }
            base.Dispose(disposing);
            }

        /// <summary>
        /// Lays out a header holding the property label above a values panel. The values panel
        /// contains the left panel, a separator and the right panel, all inside a one-pixel border
        /// in the control-text colour. Sizes and docking come from the resources.
        /// </summary>
        private void InitializeComponent ()
            {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(DiffValueForm));
            this.tbLeft = new TextBox();
            this.labelLeft = new Label();
            this.panelLeft = new Panel();
            this.panelSeparator = new Panel();
            this.panelRight = new Panel();
            this.tbRight = new TextBox();
            this.labelRight = new Label();
            this.panelValues = new Panel();
            this.border = new BorderedPanel();
            this.panelHeader = new Panel();
            this.labelProperty = new Label();
            this.panelLeft.SuspendLayout();
            this.panelRight.SuspendLayout();
            this.panelValues.SuspendLayout();
            this.border.SuspendLayout();
            this.panelHeader.SuspendLayout();
            this.SuspendLayout();
            // 
            // tbLeft
            // 
            resources.ApplyResources(this.tbLeft, "tbLeft");
            // Only the left box is given the control background explicitly; the right box keeps
            // its resource or default colour.
            this.tbLeft.BackColor = SystemColors.Control;
            this.tbLeft.Name = "tbLeft";
            this.tbLeft.ReadOnly = true;
            // Both text boxes share the form's Escape handler.
            this.tbLeft.KeyDown += new KeyEventHandler(this.DiffValueForm_KeyDown);
            // 
            // labelLeft
            // 
            resources.ApplyResources(this.labelLeft, "labelLeft");
            this.labelLeft.Name = "labelLeft";
            // 
            // panelLeft
            // 
            this.panelLeft.Controls.Add(this.tbLeft);
            this.panelLeft.Controls.Add(this.labelLeft);
            resources.ApplyResources(this.panelLeft, "panelLeft");
            this.panelLeft.Name = "panelLeft";
            // 
            // panelSeparator
            // 
            resources.ApplyResources(this.panelSeparator, "panelSeparator");
            this.panelSeparator.Name = "panelSeparator";
            // 
            // panelRight
            // 
            this.panelRight.Controls.Add(this.tbRight);
            this.panelRight.Controls.Add(this.labelRight);
            resources.ApplyResources(this.panelRight, "panelRight");
            this.panelRight.Name = "panelRight";
            // 
            // tbRight
            // 
            resources.ApplyResources(this.tbRight, "tbRight");
            this.tbRight.Name = "tbRight";
            this.tbRight.ReadOnly = true;
            this.tbRight.KeyDown += new KeyEventHandler(this.DiffValueForm_KeyDown);
            // 
            // labelRight
            // 
            resources.ApplyResources(this.labelRight, "labelRight");
            this.labelRight.Name = "labelRight";
            // 
            // panelValues
            // 
            this.panelValues.Controls.Add(this.panelRight);
            this.panelValues.Controls.Add(this.panelSeparator);
            this.panelValues.Controls.Add(this.panelLeft);
            resources.ApplyResources(this.panelValues, "panelValues");
            this.panelValues.Name = "panelValues";
            // 
            // border
            // 
            this.border.BorderBottomColor = SystemColors.ControlText;
            this.border.BorderBottomWidth = 1;
            this.border.BorderLeftColor = SystemColors.ControlText;
            this.border.BorderLeftWidth = 1;
            this.border.BorderRightColor = SystemColors.ControlText;
            this.border.BorderRightWidth = 1;
            this.border.BorderTopColor = SystemColors.ControlText;
            this.border.BorderTopWidth = 1;
            this.border.Controls.Add(this.panelValues);
            this.border.Controls.Add(this.panelHeader);
            resources.ApplyResources(this.border, "border");
            this.border.Name = "border";
            // 
            // panelHeader
            // 
            this.panelHeader.Controls.Add(this.labelProperty);
            resources.ApplyResources(this.panelHeader, "panelHeader");
            this.panelHeader.Name = "panelHeader";
            // 
            // labelProperty
            // 
            resources.ApplyResources(this.labelProperty, "labelProperty");
            this.labelProperty.Name = "labelProperty";
            // 
            // DiffValueForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = SystemColors.Control;
            this.Controls.Add(this.border);
            this.DoubleBuffered = true;
            // A sizable tool window with no minimize or maximize box, no icon and no taskbar
            // entry; double buffering reduces flicker while resizing.
            this.FormBorderStyle = FormBorderStyle.SizableToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DiffValueForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            // Load colours the label, Resize rebalances the panels and KeyDown handles Escape.
            this.Load += new EventHandler(this.DiffValueForm_Load);
            this.Resize += new EventHandler(this.DiffValueForm_Resize);
            this.KeyDown += new KeyEventHandler(this.DiffValueForm_KeyDown);
            this.panelLeft.ResumeLayout(false);
            this.panelLeft.PerformLayout();
            this.panelRight.ResumeLayout(false);
            this.panelRight.PerformLayout();
            this.panelValues.ResumeLayout(false);
            this.border.ResumeLayout(false);
            this.panelHeader.ResumeLayout(false);
            this.ResumeLayout(false);
            }
        }
    }
