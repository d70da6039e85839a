using System;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    /// <summary>
    /// Edits an Index or PrimaryKey: its name and description, whether it is unique, and which
    /// columns of its table it covers. The index changes only in SaveModifications.
    /// </summary>
    [CLSCompliant(false)]
    public class IndexPropertiesEditor : UserControl
    {
        private NamedObjectEditControl namedObjectEditControl;
        private CheckBox uniqueCB;
        private TableColumnListSelectionControl columnsList;
        private Index _index;
        private bool _columnsValid;

        public event ValidChangeHandler ValidChanged;

        public IndexPropertiesEditor()
        {
            namedObjectEditControl = new NamedObjectEditControl();
            uniqueCB = new CheckBox();
            columnsList = new TableColumnListSelectionControl();
            SuspendLayout();
            namedObjectEditControl.Dock = DockStyle.Top;
            uniqueCB.Dock = DockStyle.Top;
            uniqueCB.Text = LocalizedStrings.Unique;
            columnsList.Dock = DockStyle.Fill;
            Controls.Add(columnsList);
            Controls.Add(uniqueCB);
            Controls.Add(namedObjectEditControl);
            Size = new System.Drawing.Size(360, 260);
            ResumeLayout(false);
            namedObjectEditControl.ValidChanged += new ValidChangeHandler(OnPartValidChanged);
            columnsList.ColumnSelected += new ColumnEventHandler(OnColumnsChanged);
            columnsList.ColumnDeselected += new ColumnEventHandler(OnColumnsChanged);
        }

        public Index Index
        {
            get { return _index; }
            set
            {
                _index = value;
                namedObjectEditControl.NamedObject = value;
                columnsList.Clear();
                Enabled = value != null && UI.IsEditable;
                if (value == null)
                    return;
                if (value.Table != null)
                {
                    // A new primary key replaces the table's one under the same name, so only index
                    // names are checked against their siblings.
                    namedObjectEditControl.ValidationCollection = value is PrimaryKey ? null : value.Table.Indexes;
                    columnsList.AddTable(value.Table);
                    foreach (Column column in value.Columns)
                        columnsList.SetCheckState(column, true);
                }
                uniqueCB.Checked = value.Unique;
                uniqueCB.Enabled = !(value is PrimaryKey);
                CheckColumns();
            }
        }

        public bool IsInputValid
        {
            get { return namedObjectEditControl.IsInputValid && _columnsValid; }
        }

        public void SaveModifications()
        {
            if (_index == null)
                return;
            _index.Updating = true;
            namedObjectEditControl.SaveModifications();
            _index.Unique = uniqueCB.Checked;
            if (_index.Table != null)
            {
                _index.Columns.Clear();
                foreach (Column column in _index.Table.Columns)
                {
                    if (columnsList.IsChacked(column))
                        _index.Columns.Add(column);
                }
            }
            _index.Updating = false;
        }

        private void OnColumnsChanged(object sender, ColumnEventArgs args)
        {
            CheckColumns();
        }

        private void CheckColumns()
        {
            bool anyChecked = false;
            if (_index != null && _index.Table != null)
            {
                foreach (Column column in _index.Table.Columns)
                    anyChecked |= columnsList.IsChacked(column);
            }
            bool old = _columnsValid;
            _columnsValid = anyChecked;
            if (old != _columnsValid)
                OnPartValidChanged(this, anyChecked ? null : LocalizedStrings.ThereMustBeSomeColumsInTheKey);
        }

        private void OnPartValidChanged(object sender, string message)
        {
            if (ValidChanged != null)
                ValidChanged(this, message);
        }
    }
}
