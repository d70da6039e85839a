using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Edits a ForeignKey: its name and description, the parent (target) table, the key columns
    /// of its own table and of the parent table (paired in table order), and the update and
    /// delete rules. The key changes only in SaveModifications.
    /// </summary>
    [CLSCompliant(false)]
    public class ForeignKeyEditControl : UserControl
    {
        private NamedObjectEditControl namedObjectEditControl;
        private Label targetLabel;
        private ComboBox targetCombo;
        private ComboBox updateRuleCombo;
        private ComboBox deleteRuleCombo;
        private TableColumnListSelectionControl childColumns;
        private TableColumnListSelectionControl parentColumns;
        private ForeignKey _foreignKey;
        private string _lastMessage;
        private bool _keyValid;

        public event ValidChangeHandler ValidChanged;

        public ForeignKeyEditControl()
        {
            namedObjectEditControl = new NamedObjectEditControl();
            targetLabel = new Label();
            targetCombo = new ComboBox();
            updateRuleCombo = new ComboBox();
            deleteRuleCombo = new ComboBox();
            childColumns = new TableColumnListSelectionControl();
            parentColumns = new TableColumnListSelectionControl();
            SplitContainer split = new SplitContainer();
            SuspendLayout();
            namedObjectEditControl.Dock = DockStyle.Top;
            targetLabel.Text = LocalizedStrings.TargetTable;
            targetLabel.Dock = DockStyle.Top;
            foreach (ComboBox combo in new ComboBox[] { targetCombo, updateRuleCombo, deleteRuleCombo })
            {
                combo.DropDownStyle = ComboBoxStyle.DropDownList;
                combo.Dock = DockStyle.Top;
            }
            updateRuleCombo.Items.AddRange(Enum.GetNames(typeof(ForeignKeyRule)));
            deleteRuleCombo.Items.AddRange(Enum.GetNames(typeof(ForeignKeyRule)));
            split.Dock = DockStyle.Fill;
            childColumns.Dock = DockStyle.Fill;
            parentColumns.Dock = DockStyle.Fill;
            split.Panel1.Controls.Add(childColumns);
            split.Panel2.Controls.Add(parentColumns);
            Controls.Add(split);
            Controls.Add(deleteRuleCombo);
            Controls.Add(updateRuleCombo);
            Controls.Add(targetCombo);
            Controls.Add(targetLabel);
            Controls.Add(namedObjectEditControl);
            Size = new System.Drawing.Size(420, 300);
            ResumeLayout(false);
            namedObjectEditControl.ValidChanged += new ValidChangeHandler(OnNameValidChanged);
            targetCombo.SelectedIndexChanged += new EventHandler(targetCombo_SelectedIndexChanged);
            childColumns.ColumnSelected += new ColumnEventHandler(OnColumnsChanged);
            childColumns.ColumnDeselected += new ColumnEventHandler(OnColumnsChanged);
            parentColumns.ColumnSelected += new ColumnEventHandler(OnColumnsChanged);
            parentColumns.ColumnDeselected += new ColumnEventHandler(OnColumnsChanged);
        }

        public ForeignKey ForeignKey
        {
            get { return _foreignKey; }
            set
            {
                _foreignKey = value;
                namedObjectEditControl.NamedObject = value;
                childColumns.Clear();
                parentColumns.Clear();
                targetCombo.Items.Clear();
                Enabled = value != null && UI.IsEditable;
                if (value == null || value.Table == null)
                    return;
                namedObjectEditControl.ValidationCollection = value.Table.ForeignKeys;
                childColumns.AddTable(value.Table);
                foreach (Column column in value.Columns)
                    childColumns.SetCheckState(column, true);
                if (value.Table.Database != null)
                {
                    foreach (Table table in value.Table.Database.Tables)
                        targetCombo.Items.Add(table);
                }
                updateRuleCombo.SelectedItem = value.UpdateRule.ToString();
                deleteRuleCombo.SelectedItem = value.DeleteRule.ToString();
                // Selecting the parent fills its column list; its key columns are checked after.
                targetCombo.SelectedItem = value.ParentTable;
                if (value.ParentTable != null)
                {
                    foreach (Column column in value.ParentColumns)
                        parentColumns.SetCheckState(column, true);
                }
                CheckKey();
            }
        }

        public bool IsInputValid
        {
            get { return namedObjectEditControl.IsInputValid && _keyValid; }
        }

        /// <summary>
        /// Why the key is not valid, or null.
        /// </summary>
        public string LastValidationErrorMessage
        {
            get { return _lastMessage; }
        }

        public void SaveModifications()
        {
            if (_foreignKey == null || _foreignKey.Table == null)
                return;
            _foreignKey.Updating = true;
            namedObjectEditControl.SaveModifications();
            Table parent = targetCombo.SelectedItem as Table;
            _foreignKey.ParentTable = parent;
            _foreignKey.Columns.Clear();
            foreach (Column column in Checked(childColumns, _foreignKey.Table))
                _foreignKey.Columns.Add(column);
            _foreignKey.ParentColumns.Clear();
            foreach (Column column in Checked(parentColumns, parent))
                _foreignKey.ParentColumns.Add(column);
            if (updateRuleCombo.SelectedItem != null)
                _foreignKey.UpdateRule = (ForeignKeyRule)Enum.Parse(typeof(ForeignKeyRule), updateRuleCombo.SelectedItem.ToString());
            if (deleteRuleCombo.SelectedItem != null)
                _foreignKey.DeleteRule = (ForeignKeyRule)Enum.Parse(typeof(ForeignKeyRule), deleteRuleCombo.SelectedItem.ToString());
            _foreignKey.Updating = false;
        }

        private static List<Column> Checked(TableColumnListSelectionControl list, Table table)
        {
            List<Column> result = new List<Column>();
            if (table != null)
            {
                foreach (Column column in table.Columns)
                {
                    if (list.IsChacked(column))
                        result.Add(column);
                }
            }
            return result;
        }

        private void targetCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            parentColumns.Clear();
            if (targetCombo.SelectedItem is Table)
                parentColumns.AddTable((Table)targetCombo.SelectedItem);
            CheckKey();
        }

        private void OnColumnsChanged(object sender, ColumnEventArgs args)
        {
            CheckKey();
        }

        /// <summary>
        /// Checks the chosen columns the way ForeignKey.Validate does, on a key built from them.
        /// </summary>
        private void CheckKey()
        {
            string message = null;
            Table parent = targetCombo.SelectedItem as Table;
            if (_foreignKey == null || _foreignKey.Table == null)
                message = null;
            else if (parent == null)
                message = LocalizedStrings.ParentTableIsNotSet;
            else
            {
                List<Column> columns = Checked(childColumns, _foreignKey.Table);
                if (columns.Count == 0)
                    message = LocalizedStrings.ThereMustBeSomeColumsInTheKey;
                else
                {
                    ForeignKey probe = new ForeignKey(parent, _foreignKey.Table, _foreignKey.Name);
                    foreach (Column column in columns)
                        probe.Columns.Add(column);
                    foreach (Column column in Checked(parentColumns, parent))
                        probe.ParentColumns.Add(column);
                    try
                    {
                        probe.Validate();
                    }
                    catch (ForeignKeyException ex)
                    {
                        message = ex.Message;
                    }
                }
            }
            _lastMessage = message;
            bool old = _keyValid;
            _keyValid = message == null;
            if (old != _keyValid && ValidChanged != null)
                ValidChanged(this, message);
        }

        private void OnNameValidChanged(object sender, string message)
        {
            if (ValidChanged != null)
                ValidChanged(this, message);
        }
    }
}
