/*
 * Lists tables and their columns as a checkable tree and raises ColumnSelected or ColumnDeselected
 * when a column node's check changes. _reg maps each table and column to its node, so callers
 * address nodes by object. Checking or unchecking a table applies the same state to all its
 * columns while _propagateToColumns is true; unchecking a column unchecks its table without
 * touching the other columns.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Bentley.EC.DBStructure.Controls
{
    [CLSCompliant(false)]
    public class TableColumnListSelectionControl : UserControl
    {
        private event ColumnEventHandler _columnSelected;
        private event ColumnEventHandler _columnDeselected;

        public event ColumnEventHandler ColumnSelected
        {
            add { _columnSelected += value; }
            remove { _columnSelected -= value; }
        }

        public event ColumnEventHandler ColumnDeselected
        {
            add { _columnDeselected += value; }
            remove { _columnDeselected -= value; }
        }

        /// <summary>
        /// Holds tables and columns together; tvTablesColumns_AfterCheck looks up a column's Table
        /// here, so a table must stay registered while any of its columns is.
        /// </summary>
        private Dictionary<NamedObject, TreeNode> _reg = new Dictionary<NamedObject, TreeNode>();
        private bool _propagateToColumns = true;
        private string _selectColumnPrompt = LocalizedStrings.SelectAColumnToSeeItsTypeInformation;
        private IContainer components;
        private TreeView tvTablesColumns;

        public TableColumnListSelectionControl()
        {
            InitializeComponent();
            ImageList _imageList = new ImageList();
            UIHelper.LoadImages(_imageList, "Bentley.EC.DBStructure.Resources.Icons.bmp");
            tvTablesColumns.ImageList = _imageList;
        }

        public void AddTable(Table t)
        {
            // A table already listed is ignored; its columns must not already be registered, since
            // Dictionary.Add throws on a duplicate key.
            if (_reg.ContainsKey(t))
                return;
            /* Add nodes for the table */
            TreeNode tn = new TreeNode(t.Name);
            // Image 1 is used for table nodes and image 2 for column nodes.
            tn.ImageIndex = 1;
            tn.SelectedImageIndex = 1;
            tn.Tag = t;
            tn.ToolTipText = _selectColumnPrompt;

            foreach (Column c in t.Columns)
            {
                TreeNode cn = new TreeNode(c.Name);
                cn.ImageIndex = 2;
                cn.SelectedImageIndex = 2;
                cn.Tag = c;
                String tip = String.Format(LocalizedStrings.Type0Size1, c.Type.DbTypeStr, c.Type.MaxLength);
                // Precision and scale are appended to the tooltip only for types whose
                // HavePrecision returns true.
                if (c.Type.HavePrecision())
                    tip += String.Format(LocalizedStrings.Precision0Scale1, c.Type.Precision, c.Type.Scale);
                cn.ToolTipText = tip;
                tn.Nodes.Add(cn);
                _reg.Add(c, cn);
            }

            tvTablesColumns.Nodes.Add(tn);
            _reg.Add(t, tn);
        }

        /// <summary>
        /// Columns go before the table because unchecking a column node unchecks its table through
        /// _reg. RemoveNO unchecks each checked node first, so ColumnDeselected fires for every
        /// checked column removed.
        /// </summary>
        public void RemoveTable(Table t)
        {
            foreach (Column c in t.Columns)
            {
                RemoveNO(c);
            }
            RemoveNO(t);
        }

        /// <summary>
        /// Propagation is off so toggling a table node does not overwrite the toggles of its own
        /// columns.
        /// </summary>
        public void InvertSelection()
        {
            _propagateToColumns = false;
            foreach (TreeNode tn in _reg.Values)
            {
                tn.Checked = !tn.Checked;
            }
            _propagateToColumns = true;
        }

        public bool IsListed(Column c)
        {
            return _reg.ContainsKey(c);
        }

        public bool IsChacked(Column c)
        {
            return IsListed(c) && _reg[c].Checked;
        }

        public void SetCheckState(Column c, bool state)
        {
            if (!IsListed(c))
                return;
            _reg[c].Checked = state;
        }

        /// <summary>
        /// Unlike RemoveTable, nothing is unchecked before the nodes are dropped.
        /// </summary>
        public void Clear()
        {
            _reg.Clear();
            tvTablesColumns.Nodes.Clear();
        }

        /// <summary>
        /// Hides the base Enabled: only the tree is switched, and its background changes between
        /// window and control colours to show the state.
        /// </summary>
        public new bool Enabled
        {
            get { return tvTablesColumns.Enabled; }
            set
            {
                tvTablesColumns.Enabled = value;
                if (tvTablesColumns.Enabled)
                    tvTablesColumns.BackColor = SystemColors.Window;
                else
                    tvTablesColumns.BackColor = SystemColors.Control;
            }
        }

        private void RemoveNO(NamedObject no)
        {
            if (_reg.ContainsKey(no))
            {
                if (_reg[no].Checked)
                    _reg[no].Checked = false;
                _reg[no].Remove();
                _reg.Remove(no);
            }
        }

        /// <summary>
        /// Checking a table sets each column node, and each of those raises its own AfterCheck and
        /// so its own event. Checking every column by hand does not check the table.
        /// </summary>
        private void tvTablesColumns_AfterCheck(object sender, TreeViewEventArgs e)
        {
            if (e.Node.Tag is Table)
            {
                Table tbl = e.Node.Tag as Table;
                if (_propagateToColumns)
                {
                    foreach (Column column in tbl.Columns)
                    {
                        _reg[column].Checked = e.Node.Checked;
                    }
                }
            }
            else if (e.Node.Tag is Column)
            {
                Column col = e.Node.Tag as Column;
                if (e.Node.Checked && _columnSelected != null)
                    _columnSelected(this, new ColumnEventArgs(col.Table, col));
                if (!e.Node.Checked && _columnDeselected != null)
                    _columnDeselected(this, new ColumnEventArgs(col.Table, col));

                if (!e.Node.Checked)
                {
                    // Propagation is off while the table is unchecked, so its other columns keep
                    // their checks; restoring the saved value keeps it off for a caller such as
                    // InvertSelection.
                    bool propagate = _propagateToColumns;
                    _propagateToColumns = false;
                    _reg[col.Table].Checked = false;
                    _propagateToColumns = propagate;
                }
            }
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TableColumnListSelectionControl));
            this.tvTablesColumns = new System.Windows.Forms.TreeView();
            this.SuspendLayout();
            // 
            // tvTablesColumns
            // 
            this.tvTablesColumns.CheckBoxes = true;
            resources.ApplyResources(this.tvTablesColumns, "tvTablesColumns");
            this.tvTablesColumns.HideSelection = false;
            this.tvTablesColumns.Name = "tvTablesColumns";
            this.tvTablesColumns.ShowNodeToolTips = true;
            this.tvTablesColumns.AfterCheck += new System.Windows.Forms.TreeViewEventHandler(this.tvTablesColumns_AfterCheck);
            // 
            // TableColumnListSelectionControl
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.tvTablesColumns);
            this.Name = "TableColumnListSelectionControl";
            this.ResumeLayout(false);

        }
    }
}
