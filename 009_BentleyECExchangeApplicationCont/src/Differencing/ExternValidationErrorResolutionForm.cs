/*
 * Shows a modal dialog that lists the errors of an extern validation run, one grid row per error,
 * and lets the user choose how to resolve them. The caller must set ValidationResults and
 * DiffManager before showing the form, because the Load handler then fills the grid from them.
 * Each key is looked up in the comparer's target set and then in its source set. Names, images and
 * styles come from the manager's services. After the dialog closes, Resolution turns the combo box
 * choice into an ErrorResolution.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Collections.Generic;
using Bentley.ECExchange.Differencing;
using BorderedPanel = Bentley.UI.Controls.WinForms.BorderedPanel;
using Bentley.ECExchangeApplication.Controls;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class ExternValidationErrorResolutionForm : System.Windows.Forms.Form
        {
        /// <summary>
        /// Caches fonts derived from the grid font, one for each text style; the form owns it and
        /// disposes it in Dispose.
        /// </summary>
        private FontList _fonts;
        private ExternValiationResults _validationResults;
        private DiffManager _manager;

        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.PictureBox pictureBox;
        private BorderedPanel border;
        private DataGridView dataGrid;
        private Label label;
        private DataGridViewImageColumn colImage;
        private DataGridViewTextBoxColumn colInstance;
        private DataGridViewImageColumn colImage2;
        private DataGridViewTextBoxColumn colRequiredItem;
        private DataGridViewTextBoxColumn colDescription;
        private DataGridViewTextBoxColumn colOdd;
        private Button buttonCancel;
        private Button buttonOK;
        private ComboBox comboBox;

        public ExternValidationErrorResolutionForm ()
            {
            InitializeComponent();

            label.Text = LocalizedStrings.ExternValidationWarning;

            _fonts = new FontList(dataGrid.Font);

            // Items are added in the same order as the ErrorResolution values, index 0
            // AcceptSelection and 1 DeclineSelection, because Resolution casts the selected index
            // directly; selecting 0 makes accepting the default.
            comboBox.Items.Add(LocalizedStrings.AcceptSelection);
            comboBox.Items.Add(LocalizedStrings.DeclineSelection);
            comboBox.SelectedIndex = 0;
            }

        /// <summary>
        /// Gets/sets the results of an extern schema validation
        /// </summary>
        public ExternValiationResults ValidationResults
            {
            get { return _validationResults; }
            set { _validationResults = value; }
            }

        /// <summary>
        /// Gets/sets the diff manager making the call
        /// </summary>
        public DiffManager DiffManager
            {
            get { return _manager; }
            set { _manager = value; }
            }

        /// <summary>
        /// Gets the resolution settings determined by the user action
        /// </summary>
        public ErrorResolution Resolution
            {
            get { return (ErrorResolution)comboBox.SelectedIndex; }
            }

        /// <summary>
        /// Populates columns with data
        /// </summary>
        private void FillList ()
            {
            dataGrid.SuspendLayout();

            foreach (ExternValidationErrorResolution err in ValidationResults.ErrorResolutions)
                {
                DataGridViewRow newRow = dataGrid.Rows[dataGrid.Rows.Add()];

                // Each row shows the selected instance and the instance it requires. Both are
                // found through GetInstance and their class definitions are read right away, so a
                // key held by neither set fails here.
                Bentley.ECObjects.Instance.IECInstance newInstance = this.GetInstance(err.SelectedKey);

                newRow.Cells[colInstance.Index].Value = _manager.NamingProvider.GetName(err.SelectedKey);
                newRow.Cells[colImage.Index].Value = _manager.ImageProvider.GetImage(newInstance.ClassDefinition, false, false);
                newRow.Cells[colInstance.Index].ToolTipText = Utility.GetInstanceToolTipText(_manager, newInstance);
                
                // Font and color follow the comparer's differencing status of the key, so the name
                // takes on whatever style TextStyle assigns to that status.
                TextStyle newStyle = TextStyle.Get(_manager.Comparer.GetStatus(err.SelectedKey));
                newRow.Cells[colInstance.Index].Style.Font = _fonts.GetFont(newStyle.FontStyle);
                newRow.Cells[colInstance.Index].Style.ForeColor = newStyle.ForeColor;

                Bentley.ECObjects.Instance.IECInstance requiredInstance = this.GetInstance(err.RequiredKey);
                newRow.Cells[colRequiredItem.Index].Value = _manager.NamingProvider.GetName(err.RequiredKey);
                newRow.Cells[colImage2.Index].Value = _manager.ImageProvider.GetImage(requiredInstance.ClassDefinition, false, false);
                newRow.Cells[colRequiredItem.Index].ToolTipText = Utility.GetInstanceToolTipText(_manager, requiredInstance);

                TextStyle newStyle2 = TextStyle.Get(_manager.Comparer.GetStatus(err.RequiredKey));
                newRow.Cells[colRequiredItem.Index].Style.Font = _fonts.GetFont(newStyle2.FontStyle);
                newRow.Cells[colRequiredItem.Index].Style.ForeColor = newStyle2.ForeColor;

                newRow.Cells[colDescription.Index].Value = err.ErrorDescription;
                newRow.Cells[colDescription.Index].ToolTipText = err.ErrorDescription;
                }

            dataGrid.ResumeLayout();
            }

        private Bentley.ECObjects.Instance.IECInstance GetInstance (Bentley.ECObjects.Instance.ECKey key)
            {
            // Prefers the target set's instance and falls back to the source set, so a key held by
            // both resolves to the target version; returns null when neither set holds the key.
            Bentley.ECObjects.Instance.IECInstance instance = _validationResults.Comparer.TargetSet.GetInstance(key);
            if (null == instance)
                instance = _validationResults.Comparer.SourceSet.GetInstance(key);
            return instance;
            }

        private void PreCommitErrorResolutionForm_Load (object sender, System.EventArgs e)
            {
            // WaitCursor shows a busy cursor while the grid is filled and restores it when it is
            // disposed at the end of the using block.
            using (new WaitCursor())
                this.FillList();
            }

        private void dataGrid_CellStateChanged (object sender, DataGridViewCellStateChangedEventArgs e)
            {
            // Clears each selection as soon as it happens, so the grid acts as a read-only list
            // with no highlighted cell.
            if (e.Cell.Selected)
                e.Cell.Selected = false;
            }

        protected override void Dispose (bool disposing)
        {
        // The cached fonts are released on every Dispose call, whether or not disposing is true,
        // before the designer components and the base form.
        _fonts.Dispose();
        if(disposing && (components != null))
        {
        components.Dispose();
        }
        base.Dispose(disposing);
        }

        private void InitializeComponent()
            {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ExternValidationErrorResolutionForm));
            this.pictureBox = new System.Windows.Forms.PictureBox();
            this.label = new System.Windows.Forms.Label();
            this.buttonCancel = new System.Windows.Forms.Button();
            this.buttonOK = new System.Windows.Forms.Button();
            this.comboBox = new System.Windows.Forms.ComboBox();
            this.border = new Bentley.UI.Controls.WinForms.BorderedPanel();
            this.dataGrid = new System.Windows.Forms.DataGridView();
            this.colImage = new System.Windows.Forms.DataGridViewImageColumn();
            this.colInstance = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colImage2 = new System.Windows.Forms.DataGridViewImageColumn();
            this.colRequiredItem = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colDescription = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.colOdd = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).BeginInit();
            this.border.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).BeginInit();
            this.SuspendLayout();
            resources.ApplyResources(this.pictureBox, "pictureBox");
            this.pictureBox.Name = "pictureBox";
            this.pictureBox.TabStop = false;
            resources.ApplyResources(this.label, "label");
            this.label.ForeColor = System.Drawing.SystemColors.ControlText;
            this.label.Name = "label";
            resources.ApplyResources(this.buttonCancel, "buttonCancel");
            this.buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonCancel.Name = "buttonCancel";
            this.buttonCancel.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.buttonOK, "buttonOK");
            this.buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.buttonOK.Name = "buttonOK";
            this.buttonOK.UseVisualStyleBackColor = true;
            resources.ApplyResources(this.comboBox, "comboBox");
            this.comboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox.FormattingEnabled = true;
            this.comboBox.Name = "comboBox";
            resources.ApplyResources(this.border, "border");
            this.border.BorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            this.border.BorderBottomWidth = ((uint)(1u));
            this.border.BorderLeftColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            this.border.BorderLeftWidth = ((uint)(1u));
            this.border.BorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            this.border.BorderRightWidth = ((uint)(1u));
            this.border.BorderTopColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            this.border.BorderTopWidth = ((uint)(1u));
            this.border.Controls.Add(this.dataGrid);
            this.border.Name = "border";
            this.dataGrid.AllowUserToAddRows = false;
            this.dataGrid.AllowUserToDeleteRows = false;
            this.dataGrid.AllowUserToResizeRows = false;
            this.dataGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dataGrid.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dataGrid.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dataGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            this.dataGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            this.dataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            this.dataGrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.colImage,
            this.colInstance,
            this.colImage2,
            this.colRequiredItem,
            this.colDescription,
            this.colOdd});
            resources.ApplyResources(this.dataGrid, "dataGrid");
            this.dataGrid.GridColor = System.Drawing.SystemColors.Info;
            this.dataGrid.MultiSelect = false;
            this.dataGrid.Name = "dataGrid";
            this.dataGrid.RowHeadersVisible = false;
            this.dataGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders;
            this.dataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect;
            this.dataGrid.ShowCellErrors = false;
            this.dataGrid.ShowEditingIcon = false;
            this.dataGrid.ShowRowErrors = false;
            this.dataGrid.StandardTab = true;
            this.dataGrid.CellStateChanged += new System.Windows.Forms.DataGridViewCellStateChangedEventHandler(this.dataGrid_CellStateChanged);
            this.colImage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            this.colImage.FillWeight = 16.48791F;
            resources.ApplyResources(this.colImage, "colImage");
            this.colImage.Name = "colImage";
            this.colImage.ReadOnly = true;
            this.colImage.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.colInstance.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(this.colInstance, "colInstance");
            this.colInstance.Name = "colInstance";
            this.colImage2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(this.colImage2, "colImage2");
            this.colImage2.Name = "colImage2";
            this.colImage2.ReadOnly = true;
            this.colImage2.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            this.colRequiredItem.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(this.colRequiredItem, "colRequiredItem");
            this.colRequiredItem.Name = "colRequiredItem";
            this.colRequiredItem.ReadOnly = true;
            this.colDescription.FillWeight = 167.1556F;
            resources.ApplyResources(this.colDescription, "colDescription");
            this.colDescription.Name = "colDescription";
            this.colDescription.ReadOnly = true;
            this.colOdd.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.colOdd.FillWeight = 12.73567F;
            resources.ApplyResources(this.colOdd, "colOdd");
            this.colOdd.Name = "colOdd";
            this.colOdd.ReadOnly = true;
            this.AcceptButton = this.buttonOK;
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.CancelButton = this.buttonCancel;
            resources.ApplyResources(this, "$this");
            this.Controls.Add(this.comboBox);
            this.Controls.Add(this.buttonCancel);
            this.Controls.Add(this.buttonOK);
            this.Controls.Add(this.border);
            this.Controls.Add(this.label);
            this.Controls.Add(this.pictureBox);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ExternValidationErrorResolutionForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Load += new System.EventHandler(this.PreCommitErrorResolutionForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox)).EndInit();
            this.border.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).EndInit();
            this.ResumeLayout(false);

            }
        }
    }
