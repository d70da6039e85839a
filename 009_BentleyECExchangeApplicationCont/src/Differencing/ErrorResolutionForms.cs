/*
 * Shows a dialog that lists broken ownership chains from relationship-strength validation and lets
 * the user accept or decline the suggested selection, and defines the per-error record and result
 * collection used for extern validation. The caller must set ValidationResults and DiffManager
 * before the form loads, because the Load handler fills the grid from both. FillList writes one
 * grid row per broken chain, takes names, images and tooltips from the DiffManager, and looks up
 * instances through the validation comparer. The chosen combo item is read back through Resolution
 * after the OK or Cancel button closes the dialog. ExternValiationResults holds
 * ExternValidationErrorResolution records, and GetAllKeys merges their required keys, without
 * duplicates, ahead of the selected keys.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using Bentley.UI.Controls.WinForms;

using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECExchange.Differencing;

using Bentley.UI;
using Bentley.UI.Configuration;
using Bentley.UI.ObjectModel;
using Bentley.UI.ObjectModel.ECPropertyPane;
using Bentley.UI.Viewing;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Dialog form whose OK and Cancel buttons close it with DialogResult OK or Cancel; its grid is
    /// display-only and the only user input is the accept/decline combo box.
    /// </summary>
    internal class RelationshipStrengthErrorResolutionForm : Form
        {
        /// <summary>
        /// Font variants built from the grid's own font and looked up by FontStyle when rows are
        /// styled; this form owns them and releases them in Dispose.
        /// </summary>
        private FontList                  _fonts;
        /// <summary>
        /// Must be assigned before the form loads; FillList reads its required key lists and broken
        /// chains, and GetInstance uses its comparer.
        /// </summary>
        private RelationshipStrengthValidationResults _validationResults;

        /// <summary>
        /// Must be assigned before the form loads; it supplies the naming provider, image provider,
        /// comparer status and source-set relationships for every row.
        /// </summary>
        private DiffManager _manager;

        public RelationshipStrengthErrorResolutionForm ()
            {
            InitializeComponent ();

            label.Text = LocalizedStrings.RelationshipStrengthWarning;

            _fonts = new FontList (dataGrid.Font);

            // Item order matters: Resolution casts SelectedIndex straight to ErrorResolution, so
            // index 0 (accept) and index 1 (decline) map to the enum members with those numeric
            // values.
            comboBox.Items.Add (LocalizedStrings.AcceptSelection);
            comboBox.Items.Add (LocalizedStrings.DeclineSelection);
            // Preselecting index 0 keeps Resolution from being a cast of -1; because the style is
            // DropDownList the user cannot type text, so the index stays 0 or 1.
            comboBox.SelectedIndex = 0;
            }


        public RelationshipStrengthValidationResults ValidationResults
            {
            get { return _validationResults; }
            set { _validationResults = value; }
            }


        public DiffManager DiffManager
            {
            get { return _manager; }
            set { _manager = value; }
            }


        /// <summary>
        /// Valid to read after the dialog closes; the value comes only from the combo box and
        /// ignores which button was pressed.
        /// </summary>
        public ErrorResolution Resolution
            {
            get { return (ErrorResolution) comboBox.SelectedIndex; }
            }


        /// <summary>
        /// Runs once when the form is first shown; the WaitCursor is disposed as soon as FillList
        /// returns.
        /// </summary>
        void PreCommitErrorResolutionForm_Load (object sender, EventArgs e)
            {
            using (new WaitCursor ())
                FillList ();
            }

        #region Filling the List


        /// <summary>
        /// Builds two key sets from the required relationship and owner keys, then adds one row per
        /// broken ownership chain. A check image appears only the first time a required key shows
        /// up across all rows, so each required key is ticked at most once in the grid.
        /// </summary>
        void FillList ()
            {
            // Layout stays suspended while rows are added and styled, and is resumed at the end of
            // the method.
            dataGrid.SuspendLayout ();

            // Dictionary used as a set for fast lookups; Add throws ArgumentException on a
            // repeated key, so the required relationship keys must be distinct.
            Dictionary<ECKey, object> allRelationships = new Dictionary<ECKey, object>(_validationResults.RequiredRelationshipKeys.Count);

            foreach (ECKey selected in _validationResults.RequiredRelationshipKeys)
                {
                allRelationships.Add (selected, null);
                }

            // Same set construction for owner keys, under the same rule that each key may appear
            // only once.
            Dictionary<ECKey, object> allOwnerInstances = new Dictionary<ECKey, object>(_validationResults.RequiredOwnerInstanceKeys.Count);

            foreach (ECKey selected in _validationResults.RequiredOwnerInstanceKeys)
                {
                allOwnerInstances.Add (selected, null);
                }

            // contains a key if it was already processed/added to grid
            Dictionary<ECKey, object> processed = new Dictionary<ECKey, object> (allOwnerInstances.Count + allRelationships.Count);
            
            foreach (OwnershipChain chain in _validationResults.BrokenOwnershipChains)
                {
                // Rows.Add() returns the new row's index, which is used to fetch the row object
                // for filling.
                DataGridViewRow row = dataGrid.Rows[dataGrid.Rows.Add ()];

                // Looked up in the target set first and then in the source set; its class
                // definition picks the row image.
                IECInstance instance = GetInstance(chain.InstanceKey);
                row.Cells[colInstance.Index].Value = _manager.NamingProvider.GetName(chain.InstanceKey);
                row.Cells[colImage.Index].Value = _manager.ImageProvider.GetImage(instance.ClassDefinition, false, false);
                row.Cells[colInstance.Index].ToolTipText = Utility.GetInstanceToolTipText(_manager, GetInstance(chain.InstanceKey));
                
                // The relationship instance is taken only from the manager's source set and cast
                // to IECRelationshipInstance for its tooltip.
                IECRelationshipInstance instanceRelationship = (IECRelationshipInstance) _manager.SourceSet.Relationships.GetInstance(chain.RelationshipKey);
                row.Cells[colRelationship.Index].Value = _manager.NamingProvider.GetName(chain.RelationshipKey);
                row.Cells[colRelationship.Index].ToolTipText = Utility.GetInstanceToolTipText(_manager, instanceRelationship);
                
                // Example: if two chains share required relationship R, the first row shows
                // Checked and the second shows Empty because R is already in processed; a key that
                // is not required always shows Empty.
                row.Cells[colCheck1.Index].Value = MarkAsSelected(chain.RelationshipKey, processed, allRelationships) ? StateImages.Checked : StateImages.Empty;
                
                // The owner is the source end of the chain's relationship and is looked up like
                // the instance, target set first.
                IECInstance ownerInstance = GetInstance(chain.OwnerInstanceKey);
                // source for relationship
                row.Cells[colImage2.Index].Value = _manager.ImageProvider.GetImage(ownerInstance.ClassDefinition, false, false);
                row.Cells[colOwnerInstance.Index].Value = _manager.NamingProvider.GetName(chain.OwnerInstanceKey);
                row.Cells[colOwnerInstance.Index].ToolTipText = Utility.GetInstanceToolTipText(_manager, ownerInstance);
                                
                // Same first-occurrence rule as the relationship column, this time checked against
                // the required owner keys.
                row.Cells[colCheck2.Index].Value = MarkAsSelected(chain.OwnerInstanceKey, processed, allOwnerInstances) ? StateImages.Checked : StateImages.Empty;
                // style nodes and row
                row.Cells[colInstance.Index].Style.Font = _fonts.GetFont (TextStyle.New.FontStyle);
                row.Cells[colInstance.Index].Style.ForeColor = TextStyle.New.ForeColor;

                row.Cells[colRelationship.Index].Style.Font = _fonts.GetFont (TextStyle.New.FontStyle);
                row.Cells[colRelationship.Index].Style.ForeColor = TextStyle.New.ForeColor;
                // Only the owner cell reflects the comparer's status for its key, so owners that
                // already exist can look different from new ones.
                TextStyle style = TextStyle.Get(_manager.Comparer.GetStatus(chain.OwnerInstanceKey));
                row.Cells[colOwnerInstance.Index].Style.Font = _fonts.GetFont (style.FontStyle);
                row.Cells[colOwnerInstance.Index].Style.ForeColor = style.ForeColor;
                }


            dataGrid.ResumeLayout ();
            }

#pragma warning disable 0219
        /// <summary>
        /// Returns true and records the key only when it is in allChecked and not yet in
        /// processedItems; any later call with the same key returns false.
        /// </summary>
        private static bool MarkAsSelected(ECKey itemKey, Dictionary<ECKey, object> processedItems, Dictionary<ECKey, object> allChecked)
            {
            if(allChecked.ContainsKey(itemKey) && !processedItems.ContainsKey(itemKey))
                {
                processedItems.Add(itemKey, null);
                return true;                
                }
            return false;                
            }
#pragma warning restore 0219
        /// <summary>
        /// Gets the instance from both Sets, first trying the Target Set
        /// </summary>
        /// <param name="key">The key.</param>
        private IECInstance GetInstance(ECKey key)
            {
            // Reads through the validation results' comparer rather than _manager; returns null
            // when neither set holds the key.
            IECInstance instance = this._validationResults.Comparer.TargetSet.GetInstance(key);
            if(instance == null)
                {
                instance = this._validationResults.Comparer.SourceSet.GetInstance(key);
                }
            return instance;
            }

        #endregion


        #region Event Handlers

        /// <summary>
        /// Clears every selection as it happens, so no cell stays highlighted and the grid works as
        /// a read-only list.
        /// </summary>
        void dataGrid_CellStateChanged (object sender, DataGridViewCellStateChangedEventArgs e)
            {
            if (e.Cell.Selected)
                e.Cell.Selected = false;
            }

        #endregion


        #region State Images

        /// <summary>
        /// Abstract only so it cannot be instantiated; its static images are shared by every
        /// instance of the form.
        /// </summary>
        private abstract class StateImages
            {
            private static Image  _checked;
            private static Image  _empty;

            public static Image Checked
                {
                get 
                    {
                    // Loaded from the embedded resource on first access and cached for all later
                    // reads.
                    if (_checked == null)
                        _checked = UIHelper.LoadImage ("Bentley.ECExchangeApplication.Controls.Differencing.Resources.check.png");

                    return _checked;
                    }
                }

            public static Image Empty
                {
                get 
                    {
                    // Same lazy caching for the blank image used in unticked check cells.
                    if (_empty == null)
                        _empty = UIHelper.LoadImage ("Bentley.ECExchangeApplication.Controls.Differencing.Resources.empty.png");

                    return _empty;
                    }
                }
            }

        #endregion


        #region Disposing


        /// <summary>
        /// Releases the cached fonts on every call, then the designer components only when
        /// disposing is true, before calling base.
        /// </summary>
        protected override void Dispose (bool disposing)
            {
            _fonts.Dispose ();

            if (disposing && components != null)
                components.Dispose ();

            base.Dispose (disposing);
            }

        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
#pragma warning disable 0169
        private System.ComponentModel.IContainer  components;
#pragma warning restore 0169

        private System.Windows.Forms.PictureBox pictureBox;
        
        private BorderedPanel border;

        private System.Windows.Forms.DataGridView   dataGrid;

        private System.Windows.Forms.Label        label;
        private System.Windows.Forms.Button       buttonCancel;
        private System.Windows.Forms.Button       buttonOK;
        private System.Windows.Forms.ComboBox     comboBox;
        private DataGridViewImageColumn colImage;
        private DataGridViewTextBoxColumn colInstance;
        private DataGridViewImageColumn colCheck1;
        private DataGridViewTextBoxColumn colRelationship;
        private DataGridViewImageColumn colCheck2;
        private DataGridViewImageColumn colImage2;
        private DataGridViewTextBoxColumn colOwnerInstance;
        private DataGridViewTextBoxColumn colOdd;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent ()
            {
            // Most sizes, positions and texts come from the form's resources through
            // ApplyResources, not from code.
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RelationshipStrengthErrorResolutionForm));
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            pictureBox = new System.Windows.Forms.PictureBox();
            label = new System.Windows.Forms.Label();
            buttonCancel = new System.Windows.Forms.Button();
            buttonOK = new System.Windows.Forms.Button();
            comboBox = new System.Windows.Forms.ComboBox();
            border = new Bentley.UI.Controls.WinForms.BorderedPanel();
            dataGrid = new System.Windows.Forms.DataGridView();
            colImage = new System.Windows.Forms.DataGridViewImageColumn();
            colInstance = new System.Windows.Forms.DataGridViewTextBoxColumn();
            colCheck1 = new System.Windows.Forms.DataGridViewImageColumn();
            colRelationship = new System.Windows.Forms.DataGridViewTextBoxColumn();
            colCheck2 = new System.Windows.Forms.DataGridViewImageColumn();
            colImage2 = new System.Windows.Forms.DataGridViewImageColumn();
            colOwnerInstance = new System.Windows.Forms.DataGridViewTextBoxColumn();
            colOdd = new System.Windows.Forms.DataGridViewTextBoxColumn();
            ((System.ComponentModel.ISupportInitialize)(pictureBox)).BeginInit();
            ((System.Windows.Forms.Control)border).SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(dataGrid)).BeginInit();
            SuspendLayout();
            // 
            // pictureBox
            // 
            resources.ApplyResources(pictureBox, "pictureBox");
            pictureBox.Name = "pictureBox";
            pictureBox.TabStop = false;
            // 
            // label
            // 
            resources.ApplyResources(label, "label");
            label.ForeColor = System.Drawing.SystemColors.ControlText;
            label.Name = "label";
            // 
            // buttonCancel
            // 
            resources.ApplyResources(buttonCancel, "buttonCancel");
            buttonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            buttonCancel.Name = "buttonCancel";
            buttonCancel.UseVisualStyleBackColor = true;
            // 
            // buttonOK
            // 
            resources.ApplyResources(buttonOK, "buttonOK");
            buttonOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            buttonOK.Name = "buttonOK";
            buttonOK.UseVisualStyleBackColor = true;
            // 
            // comboBox
            // 
            resources.ApplyResources(comboBox, "comboBox");
            comboBox.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            comboBox.FormattingEnabled = true;
            comboBox.Name = "comboBox";
            // 
            // border
            // 
            resources.ApplyResources(border, "border");
            // All four sides of the panel get the same one-pixel colour, framing the grid, which
            // is added as the panel's child below.
            border.BorderBottomColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            border.BorderBottomWidth = ((uint)(1u));
            border.BorderLeftColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            border.BorderLeftWidth = ((uint)(1u));
            border.BorderRightColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            border.BorderRightWidth = ((uint)(1u));
            border.BorderTopColor = System.Drawing.Color.FromArgb(((int)(((byte)(127)))), ((int)(((byte)(157)))), ((int)(((byte)(185)))));
            border.BorderTopWidth = ((uint)(1u));
            ((System.Windows.Forms.Control)border).Controls.Add((System.Windows.Forms.Control)dataGrid);
            ((System.Windows.Forms.Control)border).Name = "border";
            // 
            // dataGrid
            // 
            dataGrid.AllowUserToAddRows = false;
            dataGrid.AllowUserToDeleteRows = false;
            dataGrid.AllowUserToResizeRows = false;
            dataGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            dataGrid.BackgroundColor = System.Drawing.SystemColors.Window;
            dataGrid.BorderStyle = System.Windows.Forms.BorderStyle.None;
            dataGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.None;
            dataGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None;
            dataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            dataGrid.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            ((System.Windows.Forms.DataGridViewColumn)(colImage)),
            ((System.Windows.Forms.DataGridViewColumn)(colInstance)),
            ((System.Windows.Forms.DataGridViewColumn)(colCheck1)),
            ((System.Windows.Forms.DataGridViewColumn)(colRelationship)),
            ((System.Windows.Forms.DataGridViewColumn)(colCheck2)),
            ((System.Windows.Forms.DataGridViewColumn)(colImage2)),
            ((System.Windows.Forms.DataGridViewColumn)(colOwnerInstance)),
            ((System.Windows.Forms.DataGridViewColumn)(colOdd))});
            resources.ApplyResources(dataGrid, "dataGrid");
            dataGrid.GridColor = System.Drawing.SystemColors.Info;
            dataGrid.MultiSelect = false;
            dataGrid.Name = "dataGrid";
            dataGrid.RowHeadersVisible = false;
            dataGrid.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.AutoSizeToAllHeaders;
            // Single-cell selection, together with the CellStateChanged handler wired below, which
            // clears whatever gets selected.
            dataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect;
            dataGrid.ShowCellErrors = false;
            dataGrid.ShowEditingIcon = false;
            dataGrid.ShowRowErrors = false;
            dataGrid.StandardTab = true;
            dataGrid.CellStateChanged += new System.Windows.Forms.DataGridViewCellStateChangedEventHandler(this.dataGrid_CellStateChanged);
            // 
            // colImage
            // 
            colImage.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            // FillWeight has effect only in Fill mode; this column's AutoSizeMode is None, so its
            // width comes from resources.
            colImage.FillWeight = ((float)(16.48791f));
            resources.ApplyResources(colImage, "colImage");
            colImage.Name = "colImage";
            colImage.ReadOnly = true;
            colImage.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            // 
            // colInstance
            // 
            colInstance.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            colInstance.DividerWidth = 1;
            resources.ApplyResources(colInstance, "colInstance");
            colInstance.Name = "colInstance";
            // 
            // colCheck1
            // 
            colCheck1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(colCheck1, "colCheck1");
            colCheck1.Name = "colCheck1";
            colCheck1.ReadOnly = true;
            colCheck1.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            // 
            // colRelationship
            // 
            colRelationship.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            colRelationship.DefaultCellStyle = dataGridViewCellStyle1;
            colRelationship.DividerWidth = 1;
            colRelationship.FillWeight = ((float)(156.9406f));
            resources.ApplyResources(colRelationship, "colRelationship");
            colRelationship.Name = "colRelationship";
            colRelationship.ReadOnly = true;
            // 
            // colCheck2
            // 
            colCheck2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(colCheck2, "colCheck2");
            colCheck2.Name = "colCheck2";
            colCheck2.ReadOnly = true;
            colCheck2.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            // 
            // colImage2
            // 
            colImage2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(colImage2, "colImage2");
            colImage2.Name = "colImage2";
            colImage2.ReadOnly = true;
            colImage2.Resizable = System.Windows.Forms.DataGridViewTriState.False;
            // 
            // colOwnerInstance
            // 
            colOwnerInstance.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
            resources.ApplyResources(colOwnerInstance, "colOwnerInstance");
            colOwnerInstance.Name = "colOwnerInstance";
            colOwnerInstance.ReadOnly = true;
            // 
            // colOdd
            // 
            colOdd.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            colOdd.FillWeight = ((float)(79.89131f));
            resources.ApplyResources(colOdd, "colOdd");
            colOdd.Name = "colOdd";
            colOdd.ReadOnly = true;
            // 
            // PreCommitErrorResolutionForm
            // 
            AcceptButton = buttonOK;
            // No automatic scaling; the layout depends entirely on the resource values applied
            // above.
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            CancelButton = buttonCancel;
            resources.ApplyResources(this, "$this");
            Controls.Add(comboBox);
            Controls.Add(buttonCancel);
            Controls.Add(buttonOK);
            Controls.Add(border);
            Controls.Add(label);
            Controls.Add(pictureBox);
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "RelationshipStrengthErrorResolutionForm";
            ShowIcon = false;
            ShowInTaskbar = false;
            // Hooks FillList to the first showing of the form, which is why both properties must
            // be set before then.
            Load += new System.EventHandler(this.PreCommitErrorResolutionForm_Load);
            ((System.ComponentModel.ISupportInitialize)(pictureBox)).EndInit();
            ((System.Windows.Forms.Control)border).ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(dataGrid)).EndInit();
            ResumeLayout(false);

            }    
        #endregion
        }

    /// <summary>
    /// An object encapsulating all the information related to a particular error and its resolution
    /// </summary>
    public class ExternValidationErrorResolution
        {
        /// <summary>
        /// Creates a new instance of <see cref="ExternValidationErrorResolution"/> class.
        /// </summary>
        public ExternValidationErrorResolution ()
        {
        }

        /// <summary>
        /// Creates a new instance of <see cref="ExternValidationErrorResolution"/> class.
        /// </summary>
        /// <param name="selectedKey">The key of the instance that was selected for export</param>
        /// <param name="requiredInstanceKey">The key of the instance that was required to be exported but was not selected</param>
        /// <param name="errorDescription">The error description.</param>
        public ExternValidationErrorResolution (ECKey selectedKey, ECKey requiredInstanceKey, string errorDescription)
            {
            // The selected key may be null; only the required key is checked.
            _selectedKey = selectedKey;

            // The exception returned by ThrowingPolicy.Apply is what gets thrown. The
            // parameterless constructor and the RequiredKey setter skip this check, which is why
            // GetAllKeys tests RequiredKey for null.
            if(requiredInstanceKey == null)
                throw Exceptions.ThrowingPolicy.Apply(new ArgumentNullException("requiredInstanceKey"));
            
            _requiredInstanceKey = requiredInstanceKey;
            _errorDescription = errorDescription;
            }


        #region Fields

        private ECKey      _selectedKey;
        private ECKey      _requiredInstanceKey;
        private String      _errorDescription;
        /// <summary>
        /// Created empty with each record and exposed without a setter, so callers fill it by
        /// adding to the returned list.
        /// </summary>
        List<ECKey>         _requiredRelatedKeys = new List<ECKey> ();

        #endregion


        #region Properties

        /// <summary>
        /// The key of the instance that was selected for export
        /// </summary>
        public ECKey SelectedKey
            {
            get { return _selectedKey; }
            set { _selectedKey = value; }
            }

        /// <summary>
        /// The key of the instance that was required to be exported but was not selected
        /// </summary>
        public ECKey RequiredKey
            {
            get { return _requiredInstanceKey; }
            set { _requiredInstanceKey = value;}
            }

        /// <summary>
        /// The ECKeys of the instances that were required to be exported but were not selected
        /// </summary>
        public List<ECKey> RequiredRelatedKeys
            {
            get { return _requiredRelatedKeys; }
            }

        /// <summary>
        /// The description of the error.
        /// </summary>
        public string ErrorDescription
            {
            get 
                { 
                // A null description is replaced with an empty string on read, so the getter never
                // returns null.
                if(_errorDescription == null)
                    _errorDescription = string.Empty; 
                return _errorDescription; 
                }
            
            set { _errorDescription = value; }
            }

        #endregion
        }


    /// <summary>
    /// Validation results whose errors are the ExternValidationErrorResolution records; HasErrors
    /// and GetAllKeys are driven by that list.
    /// </summary>
    public class ExternValiationResults : ValidationResults
        {
        #region Constructors


        /// <summary>
        /// Creates a new instance of ExternValiationResults
        /// </summary>
        /// <param name="comparer">The comparer.</param>
        /// <param name="selectedKeys">The selected keys.</param>
        public ExternValiationResults (ObjectSetComparer comparer, List<ECKey> selectedKeys) : base (comparer, selectedKeys)
            {
            }


        #endregion


        #region Properties

        /// <summary>
        /// Replaceable through the setter; a null assignment would make HasErrors and GetAllKeys
        /// throw on access.
        /// </summary>
        List<ExternValidationErrorResolution> _errors = new List<ExternValidationErrorResolution>();

        /// <summary>
        /// If no errors are found, this will return zero length list.
        /// </summary>
        public List<ExternValidationErrorResolution> ErrorResolutions
            {
            get { return _errors; }
            set { _errors = value; }
            }

        /// <summary>
        /// Returns true if there are errors to handle
        /// </summary>
        public override bool HasErrors
            {
            // Counts only the resolution records, whatever the base results hold.
            get { return _errors.Count > 0; }
            }

        /// <summary>
        /// Flag that this class only stores and returns; its meaning is set by whoever assigns it.
        /// </summary>
        bool _orderChanged;
        /// <summary>
        /// Gets or sets a value indicating whether [selected keys order changed].
        /// </summary>
        /// <value><c>true</c> if [selected keys order changed]; otherwise, <c>false</c>.</value>
        public bool SelectedKeysOrderChanged
            {
            get { return _orderChanged; }
            set { _orderChanged = value; }
            }
        #endregion


        #region Methods



        /// <summary>
        /// Puts required keys first in error order, each followed by that error's new related keys,
        /// and then appends every selected key unfiltered. Example: E1 (required A, related B, A),
        /// E2 (required B, related C) and selected S give A, B, C, S. A key that is both required
        /// and selected appears in both parts.
        /// </summary>
        public override List<ECKey> GetAllKeys ()
            {
            // The capacity is only an estimate; the list grows if related keys push it past this
            // size.
            List<ECKey> keys = new List<ECKey> (SelectedKeys.Count + _errors.Count);
            Dictionary<ECKey, object> processed = new Dictionary<ECKey, object>(_errors.Count);

            foreach (ExternValidationErrorResolution error  in ErrorResolutions)
                {
                // Required keys are deduplicated only by the dictionary's own ECKey equality.
                if (null != error.RequiredKey && !processed.ContainsKey(error.RequiredKey))
                    {
                    processed.Add(error.RequiredKey, null);
                    keys.Add (error.RequiredKey);
                    }
                foreach (ECKey key in error.RequiredRelatedKeys)
                    {
                    // Related keys also pass KeyAlreadyInCollection, which catches different ECKey
                    // objects whose instance id, schema name and class name all match.
                    if(!processed.ContainsKey(key) && !KeyAlreadyInCollection(processed.Keys, key))
                        {
                        processed.Add(key, null);
                        keys.Add(key);
                        }
                    }
                }
            // Selected keys are added as-is, without checking them against processed.
            keys.AddRange (SelectedKeys);

            return keys;
            }

        /// <summary>
        /// Linear, case-sensitive scan that is true only when the instance id, schema name and
        /// class name all match ordinally; a null or empty collection returns false.
        /// </summary>
        public static bool KeyAlreadyInCollection(ICollection<ECKey> existingKeys, ECKey newKey)
            {
            if (existingKeys == null || 0 >= existingKeys.Count)
                return false;
            
            foreach(ECKey key in existingKeys)
                {
                if(String.Equals(key.InstanceId, newKey.InstanceId, StringComparison.Ordinal) &&
                    String.Equals(key.SchemaName, newKey.SchemaName, StringComparison.Ordinal) &&
                    String.Equals(key.ClassName, newKey.ClassName, StringComparison.Ordinal))
                    {
                    return true;
                    }
                }
            return false;
            }
        #endregion
        }
    }
