/*
 * Edits one Column's name, nullability, default and auto-increment flags and type (DbType name,
 * max length, precision, scale) in a WinForms control. Assigning Column binds the nested name
 * editor, enables the control unless the UI is not editable, and copies the column's values into
 * the inputs. After that, checkbox, combo and integer-editor events write changes straight back to
 * the column, while SaveModifications writes everything at once inside an Updating bracket.
 * Validity and its change notification come from the nested NamedObjectEditControl.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    [CLSCompliant(false)]
    public class ColumnEditControl : UserControl
    {
        private Label label1;
        private Label label2;
        private Label label3;
        private Label label4;
        private IContainer components;
        private ComboBox TypeCombo;
        private CheckBox NullableCB;
        private CheckBox HasDefaultCB;
        private CheckBox AutoIncrementCB;
        private Label label5;
        private NamedObjectEditControl namedObjectPropertiesEditor;
        private Column _column;
        /// <summary>
        /// checkedChanged, valueChanged and selectedIndexChanged are built once in CreateHandlers,
        /// so SetupHandlers and ClearHandlers add and remove the same delegate instances.
        /// </summary>
        private EventHandler checkedChanged;
        private EventHandler valueChanged;
        private IntegerValueEditor MaxLengthEdt;
        private IntegerValueEditor PrecisionEdt;
        private IntegerValueEditor ScaleEdt;
        private EventHandler selectedIndexChanged;

        public ColumnEditControl()
        {
            InitializeComponent();
            // The combo holds DbType member names as plain strings; FillValues selects by the
            // column's DbTypeStr and SaveModifications stores the selected name back.
            TypeCombo.Items.AddRange(Enum.GetNames(typeof(DbType)));
            // Only the delegates are created here; they are first attached when Column is
            // assigned, through FillValues or ClearControls.
            CreateHandlers();
            namedObjectPropertiesEditor.ValidChanged += new ValidChangeHandler(namedObjectPropertiesEditor_ValidChanged);
        }

        /// <summary>
        /// Re-raises the inner editor's validity change with this control as sender.
        /// </summary>
        private void namedObjectPropertiesEditor_ValidChanged(object sender, string message)
        {
            if (_validChanged != null)
                _validChanged(this, message);
        }

        private event ValidChangeHandler _validChanged;
        public event ValidChangeHandler ValidChanged
        {
            add { _validChanged += value; }
            remove { _validChanged -= value; }
        }

        public bool IsInputValid
        {
            get { return namedObjectPropertiesEditor.IsInputValid; }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        public Column Column
        {
            get { return _column; }
            // The name editor is bound first, then enablement, then values; a null column disables
            // the control and resets the inputs. When the column has no owning table, the
            // validation collection keeps its previous value.
            set
            {
                _column = value;
                namedObjectPropertiesEditor.NamedObject = _column;
                SetComponentsEnabled(value != null);
                if (_column != null)
                {
                    FillValues();
                    if (_column.Table != null)
                        namedObjectPropertiesEditor.ValidationCollection = _column.Table.Columns;
                }
                else
                    ClearControls();
            }
        }

        /// <summary>
        /// Does nothing without a column. TypeCombo must have a selected item, since SelectedItem
        /// is converted with ToString.
        /// </summary>
        public void SaveModifications()
        {
            if (_column == null)
                return;
            _column.Updating = true;
            namedObjectPropertiesEditor.SaveModifications();
            _column.Nullable = NullableCB.Checked;
            _column.HasDefault = HasDefaultCB.Checked;
            _column.AutoIncrement = AutoIncrementCB.Checked;
            _column.Type.MaxLength = MaxLengthEdt.Value;
            _column.Type.DbTypeStr = TypeCombo.SelectedItem.ToString();
            _column.Type.Precision = PrecisionEdt.Value;
            _column.Type.Scale = ScaleEdt.Value;
            _column.Updating = false;
        }

        /// <summary>
        /// Resets every input to zero or unchecked and selects the first DbType name; the handlers
        /// are detached meanwhile because they write into _column, which is null on this path.
        /// </summary>
        private void ClearControls()
        {
            ClearHandlers();
            NullableCB.Checked = false;
            HasDefaultCB.Checked = false;
            AutoIncrementCB.Checked = false;
            MaxLengthEdt.Value = 0;

            PrecisionEdt.Value = 0;
            ScaleEdt.Value = 0;
            TypeCombo.SelectedIndex = 0;

            SetupHandlers();
        }



        private void SetComponentsEnabled(bool enable)
        {
            // Always disable this dialog if the table is readonly
            this.Enabled = UI.IsEditable ? enable : false;
        }

        /// <summary>
        /// Copies the column into the inputs with the SetupHandlers delegates detached, then sets
        /// precision and scale enablement and reattaches them.
        /// </summary>
        private void FillValues()
        {
            ClearHandlers();
            NullableCB.Checked = _column.Nullable;
            HasDefaultCB.Checked = _column.HasDefault;
            AutoIncrementCB.Checked = _column.AutoIncrement;
            MaxLengthEdt.Value = _column.Type.MaxLength;
            PrecisionEdt.Value = _column.Type.Precision;
            ScaleEdt.Value = _column.Type.Scale;
            TypeCombo.SelectedItem = _column.Type.DbTypeStr;
            EnablePrecisionAndScaleIfNeeded();

            SetupHandlers();
        }

        /// <summary>
        /// Precision and scale are editable only for Currency and Decimal. Example: switching the
        /// combo from Decimal to String disables both editors but leaves their values as they were.
        /// </summary>
        private void EnablePrecisionAndScaleIfNeeded()
        {
            if (_column.Type.DbType == DbType.Currency || _column.Type.DbType == DbType.Decimal)
            {
                PrecisionEdt.Enabled = true;
                ScaleEdt.Enabled = true;
            }
            else
            {
                PrecisionEdt.Enabled = false;
                ScaleEdt.Enabled = false;
            }
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ColumnEditControl));
            this.NullableCB = new System.Windows.Forms.CheckBox();
            this.HasDefaultCB = new System.Windows.Forms.CheckBox();
            this.AutoIncrementCB = new System.Windows.Forms.CheckBox();
            this.TypeCombo = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.label5 = new System.Windows.Forms.Label();
            this.ScaleEdt = new Bentley.EC.DBStructure.Controls.IntegerValueEditor();
            this.PrecisionEdt = new Bentley.EC.DBStructure.Controls.IntegerValueEditor();
            this.MaxLengthEdt = new Bentley.EC.DBStructure.Controls.IntegerValueEditor();
            this.namedObjectPropertiesEditor = new Bentley.EC.DBStructure.Controls.NamedObjectEditControl();
            this.SuspendLayout();
            // 
            // NullableCB
            // 
            resources.ApplyResources(this.NullableCB, "NullableCB");
            this.NullableCB.Name = "NullableCB";
            // 
            // HasDefaultCB
            // 
            resources.ApplyResources(this.HasDefaultCB, "HasDefaultCB");
            this.HasDefaultCB.Name = "HasDefaultCB";
            // 
            // AutoIncrementCB
            // 
            resources.ApplyResources(this.AutoIncrementCB, "AutoIncrementCB");
            this.AutoIncrementCB.Name = "AutoIncrementCB";
            // 
            // TypeCombo
            // 
            this.TypeCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            resources.ApplyResources(this.TypeCombo, "TypeCombo");
            this.TypeCombo.Name = "TypeCombo";
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // label3
            // 
            resources.ApplyResources(this.label3, "label3");
            this.label3.Name = "label3";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // label5
            // 
            resources.ApplyResources(this.label5, "label5");
            this.label5.Name = "label5";
            // 
            // ScaleEdt
            // 
            resources.ApplyResources(this.ScaleEdt, "ScaleEdt");
            this.ScaleEdt.Name = "ScaleEdt";
            this.ScaleEdt.Value = 0;
            this.ScaleEdt.ValueChanged += new System.EventHandler(this.MaxLengthEdt_ValueChanged);
            // 
            // PrecisionEdt
            // 
            resources.ApplyResources(this.PrecisionEdt, "PrecisionEdt");
            this.PrecisionEdt.Name = "PrecisionEdt";
            this.PrecisionEdt.Value = 0;
            this.PrecisionEdt.ValueChanged += new System.EventHandler(this.MaxLengthEdt_ValueChanged);
            // 
            // MaxLengthEdt
            // 
            resources.ApplyResources(this.MaxLengthEdt, "MaxLengthEdt");
            this.MaxLengthEdt.Name = "MaxLengthEdt";
            this.MaxLengthEdt.Value = 0;
            this.MaxLengthEdt.ValueChanged += new System.EventHandler(this.MaxLengthEdt_ValueChanged);
            // 
            // namedObjectPropertiesEditor
            // 
            resources.ApplyResources(this.namedObjectPropertiesEditor, "namedObjectPropertiesEditor");
            this.namedObjectPropertiesEditor.Name = "namedObjectPropertiesEditor";
            this.namedObjectPropertiesEditor.NamedObject = null;
            this.namedObjectPropertiesEditor.ValidationCollection = null;
            // 
            // ColumnEditControl
            // 
            this.Controls.Add(this.ScaleEdt);
            this.Controls.Add(this.PrecisionEdt);
            this.Controls.Add(this.MaxLengthEdt);
            this.Controls.Add(this.label5);
            this.Controls.Add(this.namedObjectPropertiesEditor);
            this.Controls.Add(this.TypeCombo);
            this.Controls.Add(this.NullableCB);
            this.Controls.Add(this.HasDefaultCB);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.AutoIncrementCB);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label3);
            this.Name = "ColumnEditControl";
            resources.ApplyResources(this, "$this");
            this.ResumeLayout(false);

        }

        private void CreateHandlers()
        {
            this.checkedChanged = new EventHandler(this.NullableCB_CheckedChanged);
            this.valueChanged = new EventHandler(this.MaxLengthEdt_ValueChanged);
            this.selectedIndexChanged = new EventHandler(this.TypeCombo_SelectedIndexChanged);
        }

        /// <summary>
        /// Each call adds one more subscription per event, so calls must alternate with
        /// ClearHandlers or a handler runs twice per change.
        /// </summary>
        private void SetupHandlers()
        {
            NullableCB.CheckedChanged += checkedChanged;
            HasDefaultCB.CheckedChanged += checkedChanged;
            AutoIncrementCB.CheckedChanged += checkedChanged;
            PrecisionEdt.ValueChanged += valueChanged;
            ScaleEdt.ValueChanged += valueChanged;
            TypeCombo.SelectedIndexChanged += selectedIndexChanged;
            MaxLengthEdt.ValueChanged += valueChanged;
        }

        private void ClearHandlers()
        {
            NullableCB.CheckedChanged -= checkedChanged;
            HasDefaultCB.CheckedChanged -= checkedChanged;
            AutoIncrementCB.CheckedChanged -= checkedChanged;
            PrecisionEdt.ValueChanged -= valueChanged;
            ScaleEdt.ValueChanged -= valueChanged;
            TypeCombo.SelectedIndexChanged -= selectedIndexChanged;
            MaxLengthEdt.ValueChanged -= valueChanged;
        }

        /// <summary>
        /// The type string is written to the column first because EnablePrecisionAndScaleIfNeeded
        /// reads the type from the column, not from the combo.
        /// </summary>
        private void TypeCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            _column.Type.DbTypeStr = TypeCombo.SelectedItem.ToString();
            EnablePrecisionAndScaleIfNeeded();
        }

        /// <summary>
        /// Shared by all three checkboxes: whichever one changed, all three flags are copied to the
        /// column.
        /// </summary>
        private void NullableCB_CheckedChanged(object sender, EventArgs e)
        {
            _column.Nullable = NullableCB.Checked;
            _column.HasDefault = HasDefaultCB.Checked;
            _column.AutoIncrement = AutoIncrementCB.Checked;
        }

        /// <summary>
        /// Shared by the three integer editors: any one changing copies max length, precision and
        /// scale together.
        /// </summary>
        private void MaxLengthEdt_ValueChanged(object sender, EventArgs e)
        {
            _column.Type.MaxLength = MaxLengthEdt.Value;
            _column.Type.Precision = PrecisionEdt.Value;
            _column.Type.Scale = ScaleEdt.Value;
        }
    }
}
