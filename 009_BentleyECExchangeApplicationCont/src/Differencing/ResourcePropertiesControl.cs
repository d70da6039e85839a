/*
 * Shows a read-only, two-column grid comparing property values, one row per property with the
 * property name in the row header. SetData reads the column order and header labels from the
 * DiffManager options, so the manager must be set before SetData is called. SetData then rebuilds
 * every row. Rows where both values are present and differ get the Modified text style, using
 * fonts from a FontList based on the grid font and disposed with this control.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Bentley.ECExchange.Differencing;
using Bentley.UI.Controls.Common;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    internal class ResourcePropertiesControl : UserControl
        {
        private FontList _fonts;
        private DiffManager _manager;

        private IContainer components;
        private DataGridView dataGrid;
        private DataGridViewTextBoxColumn colInitValue;
        private DataGridViewTextBoxColumn colNewValue;

        public ResourcePropertiesControl ()
            {
            InitializeComponent ();

            // This comes after InitializeComponent, because the grid and its font exist only from
            // that point.
            _fonts = new FontList (dataGrid.Font);
            }

        public DiffManager DiffManager
            {
            get { return _manager; }
            set { _manager = value; }
            }

        /// <summary>
        /// Each row array needs at least three entries: [0] the property name, [1] the value for
        /// colInitValue, and [2] the value for colNewValue. A null value is shown as "-".
        /// </summary>
        public void SetData (List<string []> rows)
            {
            // Only the on-screen order changes; in Rows.Add, cell 0 always belongs to
            // colInitValue. For SourceLeftTargetRight, colNewValue, which carries the source
            // label, is moved to the left.
            if (_manager.Options.ValuesOrientation == ValuesOrientation.SourceLeftTargetRight)
                {
                colInitValue.DisplayIndex = 1;
                colNewValue.DisplayIndex = 0;
                }
            else
                {
                colInitValue.DisplayIndex = 0;
                colNewValue.DisplayIndex = 1;
                }

            colInitValue.HeaderText = _manager.Options.TargetValueLabel;
            colNewValue.HeaderText = _manager.Options.SourceValueLabel;

            // Clears the old rows, so each call replaces the grid's contents; an empty list leaves
            // the grid empty.
            dataGrid.Rows.Clear ();

            string left, right;
            DataGridViewRow row;

            foreach (string [] userRow in rows)
                {
                left = userRow[1] != null ? userRow[1] : "-";
                right = userRow[2] != null ? userRow[2] : "-";

                row = dataGrid.Rows [dataGrid.Rows.Add (left, right)];
                row.HeaderCell.Value = userRow[0];

                // String != compares values. For example ("Width","10","12") is highlighted, while
                // ("Width",null,"12") shows "-" and is not, because a missing side counts as no
                // change. A real value of "-" is treated as missing too.
                if ((left != right) && (left != "-") && (right != "-"))
                    {
                    row.DefaultCellStyle.ForeColor = TextStyle.Modified.ForeColor;
                    row.DefaultCellStyle.Font = _fonts.GetFont (TextStyle.Modified.FontStyle); 
                    }
                }
            }

        protected override void Dispose (bool disposing)
            {
            // The font list is disposed whatever the value of disposing is, before the designer
            // components.
            _fonts.Dispose ();

            if (disposing && (components != null))
                components.Dispose ();

            base.Dispose (disposing);
            }

        private void InitializeComponent ()
            {
            // Designer layout: both columns fill the width and are read-only and unsortable, and
            // users cannot add, delete or resize rows.
            ComponentResourceManager resources = new ComponentResourceManager (typeof (ResourcePropertiesControl));
            dataGrid = new DataGridView ();
            colInitValue = new DataGridViewTextBoxColumn ();
            colNewValue = new DataGridViewTextBoxColumn ();
            ((ISupportInitialize) dataGrid).BeginInit ();
            SuspendLayout ();

            dataGrid.AllowUserToAddRows = false;
            dataGrid.AllowUserToDeleteRows = false;
            dataGrid.AllowUserToResizeRows = false;
            dataGrid.BackgroundColor = SystemColors.Window;
            dataGrid.BorderStyle = BorderStyle.Fixed3D;
            dataGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            dataGrid.Columns.AddRange (new DataGridViewColumn [] { colInitValue, colNewValue });
            resources.ApplyResources (dataGrid, "dataGrid");
            dataGrid.GridColor = SystemColors.ControlLight;
            dataGrid.Name = "dataGrid";
            dataGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect;

            colInitValue.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            resources.ApplyResources (colInitValue, "colInitValue");
            colInitValue.Name = "colInitValue";
            colInitValue.ReadOnly = true;
            colInitValue.SortMode = DataGridViewColumnSortMode.NotSortable;

            colNewValue.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            resources.ApplyResources (colNewValue, "colNewValue");
            colNewValue.Name = "colNewValue";
            colNewValue.ReadOnly = true;
            colNewValue.SortMode = DataGridViewColumnSortMode.NotSortable;

            resources.ApplyResources (this, "$this");
            AutoScaleMode = AutoScaleMode.Font;
            Controls.Add (dataGrid);
            Name = "ResourcePropertiesControl";
            ((ISupportInitialize) dataGrid).EndInit ();
            ResumeLayout (false);
            }
        }
    }
