/*
 * Shows the property-level details of the selected diff tree node in one shared DataGridView, with
 * a filter toolbar above it. Setting SelectedNode disposes the current view and builds a new one.
 * A class node gets a MultiInstanceView, a virtual-mode grid with one row per child instance and
 * one column per property. An instance or node-pair node gets an InstancePairView, with one row
 * per property and target and source value columns. Toolbar edits only schedule ApplyFilters,
 * which pushes the settings into the live view, while ValuesPresentation turns EC property values
 * into display strings for both views.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECExchange;
using Bentley.ECExchangeApplication.Utilities;
using Bentley.ECExchange.Differencing;
using System.Drawing;
using System.ComponentModel;
using Bentley.UI.Controls.WinForms;
using System.Globalization;
using System.Text.RegularExpressions;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>
    /// Owns the grid and toolbar, and swaps the IView that fills the grid whenever the selection
    /// changes; only one view is live at a time, held in _view.
    /// </summary>
    internal class DiffDetailsControl : UserControl
        {
        #region Fileds
        /// <summary>
        /// Supplies source and target sets, the comparer, options and extensions to whichever view
        /// is built; setting it does not rebuild the current view.
        /// </summary>
        private DiffManager _manager;
        /// <summary>
        /// Node whose details are shown; null clears the grid.
        /// </summary>
        private DiffNode _node;
        /// <summary>
        /// Font variants derived from the grid font, shared with every view so that styled cells do
        /// not each create their own Font.
        /// </summary>
        private FontList _fonts;
        /// <summary>
        /// One dialog instance reused for every cell double-click and disposed together with the
        /// control.
        /// </summary>
        private DiffValueForm _valueForm = new DiffValueForm();
        /// <summary>
        /// Wraps ApplyFilters so that toolbar edits only schedule it instead of refiltering on each
        /// keystroke.
        /// </summary>
        private DelayedOperation _applyFilters;
        /// <summary>
        /// Object-level filter for class nodes; it is kept here so that a MultiInstanceView built
        /// later starts with the same setting.
        /// </summary>
        private bool _showOnlyDifferentObjects;
        /// <summary>
        /// Current presentation of _node; replaced by UpdateDetails and disposed before each
        /// replacement and in Dispose.
        /// </summary>
        private IView _view;
        #endregion

        #region Designer Fields
        private System.ComponentModel.IContainer components;
        private BorderedPanel border;
        private System.Windows.Forms.ToolStrip toolStripFilter;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator;
        private System.Windows.Forms.ToolStripLabel tsLabelFilter;
        private System.Windows.Forms.ToolStripTextBox tstbFilter;
        private System.Windows.Forms.ToolStripLabel tslblDisplay;
        private System.Windows.Forms.ToolStripComboBox tscbShow;
        /// <summary>
        /// Shared by both view kinds; each view clears its rows and columns and sets VirtualMode to
        /// match its own fill strategy.
        /// </summary>
        protected System.Windows.Forms.DataGridView dataGrid;
        private System.Windows.Forms.Label labelNoContent;
        private System.Windows.Forms.ContextMenuStrip contextMenu;
        private System.Windows.Forms.ToolStripMenuItem miCopy;
        #endregion

        #region Constructors
        public DiffDetailsControl()
            {
            InitializeComponent();

            // The localized tooltip holds a literal backslash followed by n, and this turns it
            // into a real line break.
            this.tstbFilter.ToolTipText = LocalizedStrings.PropertyFilterTooltip.Replace("\\n", "\n");
            _applyFilters = new DelayedOperation(new Procedure(ApplyFilters), 300);
            _fonts = new FontList(this.dataGrid.Font);

            // Index 0 means all properties are shown; this assignment also raises
            // SelectedIndexChanged, which merely schedules a filter pass.
            tscbShow.SelectedIndex = 0;
            // With no node yet, UpdateDetails only hides the grid, and UpdateControls then
            // disables both toolbar inputs.
            UpdateDetails();
            UpdateControls();
            }

        #endregion

        #region Public Properties

        /// <summary>
        /// Assigning a different node rebuilds the view and refreshes the toolbar state; assigning
        /// the same reference does nothing, so it causes no reload.
        /// </summary>
        public DiffNode SelectedNode
            {
            get
                {
                return _node;
                }
            set
                {
                if (_node != value)
                    {
                    _node = value;

                    UpdateDetails();
                    UpdateControls();
                    }
                }
            }

        public DiffManager DiffManager
            {
            get { return _manager; }
            set
                {
                _manager = value;
                }
            }

        /// <summary>
        /// Backed directly by the combo: index 1 is the modified-only entry and index 0 is all
        /// properties.
        /// </summary>
        public bool ShowOnlyModifiedProperties
            {
            get
                {
                return tscbShow.SelectedIndex == 1;
                }
            set
                {
                // Setting the combo raises SelectedIndexChanged, so the change reaches the view
                // through the scheduled ApplyFilters rather than immediately.
                if (ShowOnlyModifiedProperties != value)
                    {
                    tscbShow.SelectedIndex = value ? 1 : 0;
                    }
                }
            }

        public string PropertyFilter
            {
            get
                {
                return this.tstbFilter.Text;
                }
            set
                {
                if (this.PropertyFilter != value)
                    {
                    this.tstbFilter.Text = value;
                    }
                }
            }
        /// <summary>
        /// Unlike the property filters, this is applied to a live MultiInstanceView at once; an
        /// InstancePairView ignores it.
        /// </summary>
        public bool ShowOnlyDifferentObjects
            {
            get
                {
                return _showOnlyDifferentObjects;
                }
            set
                {
                if (value != _showOnlyDifferentObjects)
                    {
                    _showOnlyDifferentObjects = value;
                    if (_view is MultiInstanceView)
                        {
                        ((MultiInstanceView)_view).ShowOnlyModifiedObjects = this.ShowOnlyDifferentObjects;
                        }
                    }
                }
            }
        #endregion

        #region Private Properties

        /// <summary>
        /// Grid visibility doubles as the flag that some view currently fills the grid, because
        /// ClearContent hides it and both views make it visible.
        /// </summary>
        private bool DisplaysContent
            {
            get { return dataGrid.Visible; }
            }

        #endregion

        #region Methods

        /// <summary>
        /// Disposes the old view first so that a MultiInstanceView drops its grid event handlers
        /// before the new view reconfigures the same grid. The new view is picked by the node's Tag
        /// type. Any other Tag, a missing node or a missing manager only hides the grid. Any
        /// exception from building the view is swallowed, leaving _view null and the grid hidden.
        /// For example, a class node with no children makes MultiInstanceView index an empty list,
        /// and that exception ends up here.
        /// </summary>
        private void UpdateDetails()
            {
            if (_view != null)
                _view.Dispose();

            if ((null == _node) || (null == _manager))
                {
                ClearContent();
                }
            else
                {
                try
                    {
                    Cursor oldCursor = Cursor.Current;
                    // Views fill the grid synchronously in their constructors, so the wait cursor
                    // covers the whole build and is restored in the finally block even on failure.
                    Cursor.Current = Cursors.WaitCursor;

                    try
                        {
                        // Both views are handed the current toolbar values, so a rebuilt view
                        // starts with the filter the user already typed.
                        if (SelectedNode.Tag is ClassContext)
                            _view = new MultiInstanceView(dataGrid, SelectedNode.Nodes, DiffManager, _fonts, this.ShowOnlyDifferentObjects, this.PropertyFilter);
                        else if (SelectedNode.Tag is ECKeyContext || SelectedNode.Tag is NodePairContext)
                            _view = new InstancePairView(dataGrid, SelectedNode, _manager, _fonts, this.ShowOnlyModifiedProperties, this.PropertyFilter);
                        else
                            ClearContent();
                        }
                    finally
                        {
                        Cursor.Current = oldCursor;
                        }
                    }
                catch (Exception)
                    {
                    _view = null;
                    ClearContent();
                    }
                }
            }

        /// <summary>
        /// The filter box is usable whenever a view is shown. The show combo is disabled for the
        /// multi-instance view, because that view only filters property columns; object filtering
        /// there goes through ShowOnlyDifferentObjects.
        /// </summary>
        private void UpdateControls()
            {
            tstbFilter.Enabled = DisplaysContent;
            tscbShow.Enabled = DisplaysContent && !(_view is MultiInstanceView);
            }

        /// <summary>
        /// Only hides the grid; rows and columns stay until the next view clears them.
        /// </summary>
        private void ClearContent()
            {
            dataGrid.Visible = false;
            }

        /// <summary>
        /// Run by the DelayedOperation after toolbar changes. It does nothing while the grid is
        /// hidden, and only InstancePairView receives the modified-properties flag.
        /// </summary>
        private void ApplyFilters()
            {
            if (DisplaysContent)
                {
                _view.PropertyFilter = this.PropertyFilter;
                if (_view is InstancePairView)
                    ((InstancePairView)_view).ShowOnlyModifiedProperties = this.ShowOnlyModifiedProperties;
                }
            }

        /// <summary>
        /// Builds the event args for one property of one source/target pair and lets the manager's
        /// extensions mark it Ignore. With no extensions registered, the args come back untouched
        /// and the property is not ignored by this step. Both views call it per column or per row
        /// on every filter pass.
        /// </summary>
        private static DiffControlFilterGridPropertyArgs GetCustomGridPropertyFilter(DiffManager manager, DiffControlGridRowContext context)
            {
            DiffControlFilterGridPropertyArgs args = new DiffControlFilterGridPropertyArgs(context.sourceInstance, context.targetInstance, context.propertyName);
            if (manager.Extensions != null)
                manager.Extensions.RaiseFilterGridProperty(args);
            return args;
            }
        #endregion

        #region IView Interface
        /// <summary>
        /// Common surface of both views: the control only needs to push the text filter and dispose
        /// them; the mode-specific flags are reached by type checks.
        /// </summary>
        private interface IView: IDisposable
            {
            string PropertyFilter { get; set; }
            }
        #endregion

        #region Event Handlers

        private void tscbShow_SelectedIndexChanged(object sender, EventArgs e)
            {
            _applyFilters.Schedule();
            }

        private void tstbFilter_TextChanged(object sender, EventArgs e)
            {
            _applyFilters.Schedule();
            }

        /// <summary>
        /// Opens the value dialog only for cells whose Tag holds a value pair, which
        /// ValuesPresentation creates when a value spans more than one line. Header cells, with a
        /// negative index, are ignored.
        /// </summary>
        private void dataGrid_CellContentDoubleClick(object sender, DataGridViewCellEventArgs e)
            {
            if ((e.RowIndex < 0) || (e.ColumnIndex < 0))
                return;

            Pair<string> valuePair = dataGrid.Rows[e.RowIndex].Cells[e.ColumnIndex].Tag as Pair<string>;
            if (valuePair == null)
                return;

            // The dialog is centred over the cell. Example: a cell at Left 100 with Width 80 and a
            // dialog 300 wide gives X = 100 - (300 - 80) / 2 = -10, in grid coordinates, before
            // PointToScreen converts it.
            Rectangle rect = dataGrid.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, false);
            int X = rect.Left - ((_valueForm.Width - rect.Width) / 2);
            int Y = rect.Top - ((_valueForm.Height - rect.Height) / 2);

            _valueForm.DiffManager = DiffManager;
            _valueForm.Location = dataGrid.PointToScreen(new Point(X, Y));
            _valueForm.Select();
            // In the multi-instance grid the row header holds the node text and the column header
            // holds the property name; the grid sets the row header lazily in CellValueNeeded,
            // before any double-click can reach the cell.
            _valueForm.Object = dataGrid.Rows[e.RowIndex].HeaderCell.Value.ToString();
            _valueForm.Property = dataGrid.Columns[e.ColumnIndex].HeaderText;
            // Target is passed as the initial value and Source as the new value, matching the
            // target and source roles of the value columns.
            _valueForm.InitialValue = valuePair.Target;
            _valueForm.NewValue = valuePair.Source;

            // Shown modally, so the grid cannot change underneath the dialog while it is open.
            _valueForm.ShowDialog();
            }

        /// <summary>
        /// Restricts typing to backspace, the wildcard characters * and ?, the ; separator between
        /// patterns, and characters accepted as alphanumeric in EC names; anything else is
        /// swallowed by setting Handled. Pasted text does not pass through this handler.
        /// </summary>
        private void tstbFilter_KeyPress(object sender, KeyPressEventArgs e)
            {
            if (
                (e.KeyChar != (char) Keys.Back)
                && (e.KeyChar != '*')
                && (e.KeyChar != '?')
                && (e.KeyChar != ';')
                && (false == ECObjects.Schema.ECNameValidation.IsValidAlphaNumericChar(e.KeyChar))
                )
                e.Handled = true;
            }

        /// <summary>
        /// Copies the grid's current selection, in the formats DataGridView produces, when there is
        /// one; with nothing selected the clipboard is left unchanged.
        /// </summary>
        private void miCopy_Click(object sender, EventArgs e)
            {
            using (new WaitCursor())
                {
                DataObject clipboardContent = dataGrid.GetClipboardContent();
                if (clipboardContent != null)
                    {
                    Clipboard.SetDataObject(dataGrid.GetClipboardContent());
                    }
                }
            }

        #endregion

        #region Overridden Events

        /// <summary>
        /// Releases the fonts, the dialog and the current view whether or not disposing is true,
        /// then does the standard component cleanup.
        /// </summary>
        protected override void Dispose(bool disposing)
            {
            _fonts.Dispose();
            _valueForm.Close();
            _valueForm.Dispose();
            if (_view != null)
                _view.Dispose();

            if (disposing && (components != null))
                {
                components.Dispose();
                }
            base.Dispose(disposing);
            }
        #endregion

        #region Component Designer generated code

        /// <summary>
        /// Builds the border panel that hosts the grid, the no-content label and the filter
        /// toolstrip. The grid is read-only with full-row selection and carries the Copy context
        /// menu. The double-click, key-press, text-changed and selection-changed handlers above are
        /// wired here, and localized text and layout come from the resources.
        /// </summary>
        private void InitializeComponent()
            {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle rowHeadersCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle rowsCellStyle = new System.Windows.Forms.DataGridViewCellStyle();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DiffDetailsControl));
            this.border = new BorderedPanel();
            this.dataGrid = new System.Windows.Forms.DataGridView();
            this.contextMenu = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.miCopy = new System.Windows.Forms.ToolStripMenuItem();
            this.labelNoContent = new System.Windows.Forms.Label();
            this.toolStripFilter = new System.Windows.Forms.ToolStrip();
            this.tsLabelFilter = new System.Windows.Forms.ToolStripLabel();
            this.tstbFilter = new System.Windows.Forms.ToolStripTextBox();
            this.toolStripSeparator = new System.Windows.Forms.ToolStripSeparator();
            this.tslblDisplay = new System.Windows.Forms.ToolStripLabel();
            this.tscbShow = new System.Windows.Forms.ToolStripComboBox();
            this.border.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).BeginInit();
            this.contextMenu.SuspendLayout();
            this.toolStripFilter.SuspendLayout();
            this.SuspendLayout();
            //
            // border
            //
            this.border.BorderBottomColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.border.BorderBottomWidth = 1U;
            this.border.BorderLeftColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.border.BorderLeftWidth = 1U;
            this.border.BorderRightColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.border.BorderRightWidth = 1U;
            this.border.BorderTopColor = System.Drawing.Color.FromArgb(127, 157, 185);
            this.border.BorderTopWidth = 1U;
            this.border.Controls.Add(this.dataGrid);
            this.border.Controls.Add(this.labelNoContent);
            this.border.Controls.Add(this.toolStripFilter);
            resources.ApplyResources(this.border, "border");
            this.border.Name = "border";
            //
            // dataGrid
            //
            this.dataGrid.AllowUserToAddRows = false;
            this.dataGrid.AllowUserToDeleteRows = false;
            this.dataGrid.AllowUserToResizeRows = false;
            this.dataGrid.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dataGrid.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.dataGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGrid.ContextMenuStrip = this.contextMenu;
            resources.ApplyResources(this.dataGrid, "dataGrid");
            this.dataGrid.GridColor = System.Drawing.SystemColors.ControlLight;
            this.dataGrid.Name = "dataGrid";
            this.dataGrid.ReadOnly = true;
            rowHeadersCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            rowHeadersCellStyle.BackColor = System.Drawing.SystemColors.Control;
            rowHeadersCellStyle.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(204)));
            rowHeadersCellStyle.ForeColor = System.Drawing.SystemColors.WindowText;
            rowHeadersCellStyle.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            rowHeadersCellStyle.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            rowHeadersCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGrid.RowHeadersDefaultCellStyle = rowHeadersCellStyle;
            rowsCellStyle.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dataGrid.RowsDefaultCellStyle = rowsCellStyle;
            this.dataGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dataGrid.ShowCellErrors = false;
            this.dataGrid.ShowEditingIcon = false;
            this.dataGrid.ShowRowErrors = false;
            this.dataGrid.StandardTab = true;
            this.dataGrid.CellContentDoubleClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGrid_CellContentDoubleClick);
            //
            // contextMenu
            //
            this.contextMenu.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.miCopy});
            this.contextMenu.Name = "contextMenu";
            resources.ApplyResources(this.contextMenu, "contextMenu");
            //
            // miCopy
            //
            resources.ApplyResources(this.miCopy, "miCopy");
            this.miCopy.Name = "miCopy";
            this.miCopy.Click += new System.EventHandler(this.miCopy_Click);
            //
            // labelNoContent
            //
            resources.ApplyResources(this.labelNoContent, "labelNoContent");
            this.labelNoContent.Name = "labelNoContent";
            //
            // toolStripFilter
            //
            resources.ApplyResources(this.toolStripFilter, "toolStripFilter");
            this.toolStripFilter.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.toolStripFilter.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tsLabelFilter,
            this.tstbFilter,
            this.toolStripSeparator,
            this.tslblDisplay,
            this.tscbShow});
            this.toolStripFilter.Name = "toolStripFilter";
            this.toolStripFilter.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            this.toolStripFilter.TabStop = true;
            //
            // tsLabelFilter
            //
            this.tsLabelFilter.Name = "tsLabelFilter";
            resources.ApplyResources(this.tsLabelFilter, "tsLabelFilter");
            //
            // tstbFilter
            //
            this.tstbFilter.Name = "tstbFilter";
            resources.ApplyResources(this.tstbFilter, "tstbFilter");
            this.tstbFilter.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.tstbFilter_KeyPress);
            this.tstbFilter.TextChanged += new System.EventHandler(this.tstbFilter_TextChanged);
            //
            // toolStripSeparator
            //
            this.toolStripSeparator.Name = "toolStripSeparator";
            resources.ApplyResources(this.toolStripSeparator, "toolStripSeparator");
            //
            // tslblDisplay
            //
            this.tslblDisplay.Name = "tslblDisplay";
            resources.ApplyResources(this.tslblDisplay, "tslblDisplay");
            //
            // tscbShow
            //
            this.tscbShow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.tscbShow.Items.AddRange(new object[] {
            resources.GetString("tscbShow.Items"),
            resources.GetString("tscbShow.Items1")});
            this.tscbShow.Name = "tscbShow";
            resources.ApplyResources(this.tscbShow, "tscbShow");
            this.tscbShow.SelectedIndexChanged += new System.EventHandler(this.tscbShow_SelectedIndexChanged);
            //
            // DiffDetailsControl
            //
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.border);
            this.DoubleBuffered = true;
            this.Name = "DiffDetailsControl";
            this.border.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.dataGrid)).EndInit();
            this.contextMenu.ResumeLayout(false);
            this.toolStripFilter.ResumeLayout(false);
            this.toolStripFilter.PerformLayout();
            this.ResumeLayout(false);
            }

        #endregion

        #region InnerClasses
        /// <summary>
        /// Static helpers that turn EC property values into display text plus a line count. Callers
        /// use the count to decide between showing text inline, enabling wrap, or storing a value
        /// pair for the dialog.
        /// </summary>
        private abstract class ValuesPresentation
        {
            /// <summary>
            /// Returns the text of one property and reports its kind through valueType. A missing
            /// instance gives the NoValue text with the primitive kind and one line. A property
            /// that cannot be found gives the Null text through ValueToStrng.
            /// </summary>
            public static string GetValue(IECInstance instance, string accessor, out string valueType, out int lineCount)
            {
                lineCount = 1;
                valueType = LocalizedStrings.PrimitiveValueType;
                if (instance == null)
                    return LocalizedStrings.NoValue;

                IECPropertyValue value = instance.FindPropertyValue(accessor, false, false, false);
                if (value != null)
                {
                    if (value.IsArray)
                        valueType = LocalizedStrings.ArrayValueType;
                    else if (value.IsStruct)
                        valueType = LocalizedStrings.StructValueType;
                }
                return ValueToStrng(instance.FindPropertyValue(accessor, false, false, false), 0, out lineCount);
            }

            /// <summary>
            /// Dispatches on the value kind. Null and primitive values are one line; structs and
            /// arrays report the summed line counts of their members. The indent value is only
            /// forwarded to the struct and array formatters.
            /// </summary>
            public static string ValueToStrng(IECPropertyValue val, int indent, out int lineCount)
            {
                lineCount = 1;
                if ((val == null) || val.IsNull)
                    return LocalizedStrings.NullValue;

                if (val.IsPrimitive)
                    return val.StringValue;

                if (val.IsStruct)
                    return StructToString((IECStructValue)val, indent, out lineCount);

                if (val.IsArray)
                    return ArrayToString((IECArrayValue)val, indent, out lineCount);

                return LocalizedStrings.CannotDisplayValue;
            }

            /// <summary>
            /// Writes each element as "[index]: text" on its own line, and drops the trailing
            /// newline at the end. lineCount is the sum of the elements' counts, so an empty array
            /// yields an empty string with lineCount 0. Example: elements 4 and 9 give "[0]:
            /// 4\n[1]: 9" and lineCount 2.
            /// </summary>
            private static string ArrayToString(IECArrayValue arr, int indent, out int lineCount)
            {
                string str = "";
                lineCount = 0;
                int i = 0;
                int childLineCount;
                foreach (IECPropertyValue val in arr)
                    {
                    // Indentation is added only before the second and later entries, because the
                    // first entry continues the line the caller has already started.
                    if (i > 0)
                        {
                        str += GetSpaces(indent);
                        }
                    // Nested values are formatted with indent 0, so their continuation lines are
                    // not shifted under the outer entry.
                    str += string.Format(System.Globalization.CultureInfo.InvariantCulture, "[{0}]: {1}\n", i++, ValueToStrng(val, 0, out childLineCount));
                    lineCount += childLineCount;
                    }
                if (str.Length > 0)
                    return str.Remove(str.Length - 1);
                return str;
            }

            /// <summary>
            /// Lists the struct's members sorted by name, as "name: value", padding after the colon
            /// so that all values start in one column. Example: members Id and Length give a
            /// padding of 4 spaces after "Id: " and none after "Length: ". Each member's value is
            /// looked up by name, and lineCount sums the members' counts.
            /// </summary>
            private static string StructToString(IECStructValue structure, int indent, out int lineCount)
            {
                lineCount = 0;
                List<string> names = new List<string>();
                int maxNameLength = 0;
                foreach (ECProperty prop in structure.ClassDefinition)
                    {
                    names.Add(prop.Name);
                    if (maxNameLength < prop.Name.Length)
                        maxNameLength = prop.Name.Length;
                    }
                names.Sort();
                string result = "";
                int childLineCount;
                int i = 0;
                foreach (string name in names)
                    {
                    if (i > 0)
                        {
                        result += GetSpaces(indent);
                        }
                    result += name + ": " + GetSpaces(maxNameLength - name.Length) + ValueToStrng(structure.FindPropertyValue(name, false, false, false), 0, out childLineCount) + "\n";
                    lineCount += childLineCount;
                    i++;
                    }
                if (result.Length > 0)
                    return result.Remove(result.Length - 1);
                return result;
                }

            private static string GetSpaces(int indent)
                {
                string indentStr = "";
                for (int i = 0; i < indent; i++)
                    indentStr += " ";
                return indentStr;
                }

            /// <summary>
            /// Builds the text of one grid cell from a source/target pair. When both sides exist, a
            /// multi-line value on either side shows only the target's value kind and stores both
            /// texts in valuePair for the dialog. Otherwise differing values show as "{a} != {b}",
            /// and equal values show once. Example: source 5, target 7, with
            /// ValueRegardingTargetIsShown, gives "{5} != {7}"; the other orientation gives "{7} !=
            /// {5}". equal is true only when both sides exist and their texts match.
            /// </summary>
            public static string GetValue(Pair<IECInstance> pair, string accessor, ValuesOrientation orientation, out int lineCount, out Pair<string> valuePair, out bool equal)
            {
                equal = false;
                valuePair = null;
                if ((pair.Source != null) && (pair.Target != null))
                {
                    string valueType;
                    string valueType1;
                    int lineCount1;
                    int lineCount2;
                    string val1 = GetValue(pair.Source, accessor, out valueType, out lineCount1);
                    string val2 = GetValue(pair.Target, accessor, out valueType1, out lineCount2);
                    // Compares display strings, so values that format identically count as equal.
                    equal = val1 == val2;
                    if ((lineCount1 > 1) || (lineCount2 > 1))
                        {
                        valuePair = new Pair<string>(val1, val2);
                        lineCount = 1;
                        return valueType1;
                        }
                    else
                        {
                        if (val1 != val2)
                            {
                            lineCount = 1;
                            if (orientation == ValuesOrientation.ValueRegardingTargetIsShown)
                                return "{" + val1 + "} != {" + val2 + "}";
                            else
                                return "{" + val2 + "} != {" + val1 + "}";
                            }
                        }
                    lineCount = 1;
                    return val2;
                    }

                // Only one side exists, as for new or deleted objects, so its value is shown as
                // is. A multi-line value still gets a value pair, with an empty string on the
                // missing side.
                IECInstance sourceOrTarget = (pair.Source != null ? pair.Source : pair.Target);
                string valType;
                string value = GetValue(sourceOrTarget, accessor, out valType, out lineCount);
                if (lineCount > 1)
                    {
                    string srcValue = (pair.Source != null ? value : "");
                    string tgtValue = (pair.Target != null ? value : "");
                    valuePair = new Pair<string>(srcValue, tgtValue);
                    return valType;
                    }
                return value;
                }
            }

        /// <summary>
        /// Virtual-mode grid for a class node: one row per child node, three fixed columns for the
        /// resource marker, ID and status, and then one column per property of the class in name
        /// order. Cell contents are produced on demand in grid_CellValueNeeded from the node list
        /// that is currently active.
        /// </summary>
        private class MultiInstanceView : IView
            {
            #region Fields

            /// <summary>
            /// Built once per view by CommonColumns; the view's other code assumes these three
            /// occupy column indexes 0 to 2.
            /// </summary>
            private List<DataGridViewColumn> _commonColumns;
            /// <summary>
            /// Handlers are held in fields so that Dispose can detach exactly the delegates that
            /// were attached.
            /// </summary>
            private DataGridViewCellValueEventHandler _onCellValueNeeded;
            private DataGridViewCellMouseEventHandler _onColumnHeaderClick;
            private DataGridView _grid;
            /// <summary>
            /// Every child node, in display order; sorting by status reorders this list in place.
            /// </summary>
            private List<DiffNode> _allNodes;
            /// <summary>
            /// Subset of _allNodes with a status other than None, in the same order; it is rebuilt
            /// by FillModifiedNodes after every sort.
            /// </summary>
            private List<DiffNode> _modifiedNodes;
            /// <summary>
            /// Points at either _allNodes or _modifiedNodes; the identity of that reference is the
            /// modified-only flag.
            /// </summary>
            private List<DiffNode> _nodes;
            private DiffManager _manager;
            /// <summary>
            /// Property names in the same order as the property columns, so a column index minus
            /// the common column count selects the name; null until PrepareGrid runs.
            /// </summary>
            private List<string> _propertyNames;
            private string _propertyFilter;
            private FontList _fonts;
            /// <summary>
            /// A 1x1 transparent bitmap used as the image column's default image, so rows without a
            /// resource draw nothing visible there.
            /// </summary>
            private Image _emptyImage;
            private Image _resourceImage;
            #endregion
            #region Constructor

            /// <summary>
            /// The order matters: node lists first, then the event handlers, then PrepareGrid to
            /// create the columns, and only then RowCount, which makes the grid start requesting
            /// values.
            /// </summary>
            public MultiInstanceView(DataGridView grid, DiffNodeCollection nodes, DiffManager manager, FontList fonts, bool showOnlyModifiedObjects, string propertyFilter)
                {
                _onCellValueNeeded = new DataGridViewCellValueEventHandler(grid_CellValueNeeded);
                _onColumnHeaderClick = new DataGridViewCellMouseEventHandler(grid_ColumnHeaderMouseClick);
                _emptyImage = new Bitmap(1,1);
                ((Bitmap)_emptyImage).MakeTransparent(((Bitmap)_emptyImage).GetPixel(0, 0));
                _resourceImage = UIHelper.LoadImage("Bentley.ECExchangeApplication.Controls.Differencing.Resources.paperclip16x16.png");

                _allNodes = new List<DiffNode>(nodes.Count);
                // Half the node count is only an initial capacity guess; the list grows as needed.
                _modifiedNodes = new List<DiffNode>(nodes.Count / 2);
                foreach (DiffNode node in nodes)
                    _allNodes.Add(node);
                FillModifiedNodes();

                // The list reference chosen here is what the ShowOnlyModifiedObjects getter later
                // compares against.
                _nodes = showOnlyModifiedObjects ? _modifiedNodes : _allNodes;

                _grid = grid;
                _fonts = fonts;
                _manager = manager;
                _propertyFilter = propertyFilter;

                _grid.CellValueNeeded += _onCellValueNeeded;
                _grid.ColumnHeaderMouseClick += _onColumnHeaderClick;

                PrepareGrid();
                _grid.RowCount = _nodes.Count;
                }

            #endregion
            #region Public Properties

            /// <summary>
            /// Switching lists clears the existing rows and resets RowCount, so every visible cell
            /// is requested again from the newly active list.
            /// </summary>
            public bool ShowOnlyModifiedObjects
                {
                get
                    {
                    return (_modifiedNodes == _nodes);
                    }
                set
                    {
                    if (value != ShowOnlyModifiedObjects)
                        {
                        if (_grid.Rows.Count > 0)
                            _grid.Rows.Clear();
                        _nodes = value ? _modifiedNodes : _allNodes;
                        _grid.RowCount = _nodes.Count;
                        }
                    }
                }

            public string PropertyFilter
                {
                get
                    {
                    return _propertyFilter;
                    }
                set
                    {
                    if (value != _propertyFilter)
                        {
                        _propertyFilter = value;
                        FilterPropertyColumns();
                        }
                    }
                }
            #endregion

            #region Private Properties

            /// <summary>
            /// Created lazily and cached, so PrepareGrid and the column index arithmetic in
            /// grid_CellValueNeeded see the same three column objects.
            /// </summary>
            private List<DataGridViewColumn> CommonColumns
                {
                get
                    {
                    if (_commonColumns == null)
                        {
                        DataGridViewImageColumn colResourceBacked = new DataGridViewImageColumn();
                        colResourceBacked.ValuesAreIcons = false;
                        // Fixed width and not resizable, so the marker column stays icon-sized.
                        colResourceBacked.Width = 16;
                        colResourceBacked.DefaultCellStyle.BackColor = SystemColors.Info;
                        colResourceBacked.Resizable = DataGridViewTriState.False;
                        colResourceBacked.Image = _emptyImage;

                        DataGridViewColumn colId = new DataGridViewTextBoxColumn();
                        colId.HeaderText = LocalizedStrings.ID;
                        colId.DefaultCellStyle.BackColor = SystemColors.Info;
                        colId.SortMode = DataGridViewColumnSortMode.NotSortable;

                        DataGridViewColumn colStatus = new DataGridViewTextBoxColumn();
                        colStatus.HeaderText = LocalizedStrings.Status;
                        colStatus.DefaultCellStyle.BackColor = SystemColors.Info;
                        // Programmatic sort mode lets grid_ColumnHeaderMouseClick set the sort
                        // glyph and reorder the node lists itself.
                        colStatus.SortMode = DataGridViewColumnSortMode.Programmatic;

                        _commonColumns = new List<DataGridViewColumn>(new DataGridViewColumn[] { colResourceBacked, colId, colStatus });
                        }
                    return _commonColumns;
                    }
                }
            #endregion

            #region Methods

            /// <summary>
            /// Takes the first child's key to choose representative source and target instances,
            /// whose class defines the property columns; all children are assumed to share that
            /// class. VirtualMode is switched on after the common columns are added, and the grid
            /// is made visible in finally even if building the columns throws.
            /// </summary>
            private void PrepareGrid()
                {
                ECKey nodeKey = ((ECKeyContext)_allNodes[0].Tag).Key;
                IECInstance sourceInstance = _manager.SourceSet.GetInstance(nodeKey);
                IECInstance targetInstance = _manager.TargetSet.GetInstance(nodeKey);

                _grid.SuspendLayout();
                try
                    {
                    _grid.Rows.Clear();
                    _grid.Columns.Clear();
                    _grid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.None;
                    _grid.DefaultCellStyle.WrapMode = DataGridViewTriState.False;
                    _grid.Columns.AddRange(CommonColumns.ToArray());
                    _grid.VirtualMode = true;
                    _propertyNames = AddPropertyColumns(sourceInstance, targetInstance);
                    FilterPropertyColumns();
                    }
                finally
                    {
                    _grid.ResumeLayout();
                    _grid.Visible = true;
                    }
                }

            private List<string> AddPropertyColumns(IECInstance source, IECInstance target)
                {
                // Uses the source class when a source instance exists, otherwise the target class.
                IECClass cls = source != null ? source.ClassDefinition : target.ClassDefinition;
                List<string> propNames = new List<string>();
                foreach (ECProperty prop in cls)
                    propNames.Add(prop.Name);

                propNames.Sort();

                foreach (string propName in propNames)
                    {
                    // Each column carries the representative instances and its property name, so
                    // that the extension filter can decide per column in FilterPropertyColumns.
                    DiffControlGridRowContext context = new DiffControlGridRowContext();
                    context.sourceInstance = source;
                    context.targetInstance = target;
                    context.propertyName = propName;

                    DataGridViewTextBoxColumn column = new DataGridViewTextBoxColumn();
                    column.HeaderText = propName;
                    column.ToolTipText = cls[propName].Description;
                    column.Resizable = DataGridViewTriState.True;
                    column.SortMode = DataGridViewColumnSortMode.NotSortable;
                    column.Tag = context;
                    _grid.Columns.Add(column);
                    }

                return propNames;
                }

            /// <summary>
            /// Shows a property column only when its upper-cased header matches the upper-cased
            /// wildcard list, or the header is empty, and no extension marks it Ignore. The first
            /// three columns are never touched by the text filter. The resource column is then
            /// shown only if some node in the current list is resource-backed; this is evaluated
            /// over _nodes at the time of the call.
            /// </summary>
            private void FilterPropertyColumns()
                {
                Regex filterRegEx = new Regex(WildCardsUtility.GetRegExpForWildCardList(PropertyFilter.ToUpper(System.Globalization.CultureInfo.InvariantCulture)));
                _grid.SuspendLayout();
                Cursor oldCursor = Cursor.Current;
                Cursor.Current = Cursors.WaitCursor;

                try
                    {
                    foreach (DataGridViewColumn column in _grid.Columns)
                        {
                        // Skips the resource, ID and status columns, which always stay visible
                        // apart from the resource check below.
                        if (column.Index < 3)
                            continue;

                        DiffControlGridRowContext context = column.Tag as DiffControlGridRowContext;
                        // Evaluated for every property column, even those the text filter then
                        // hides.
                        DiffControlFilterGridPropertyArgs e = GetCustomGridPropertyFilter(_manager, context);
                        if (filterRegEx.IsMatch(column.HeaderText.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
                            || string.IsNullOrEmpty(column.HeaderText))
                        {
                        if (!e.Ignore)
                          {
                          column.Visible = true;
                          continue;
                          }
                        }
                        column.Visible = false;
                        }
                    // check if we have resources here
                    bool showResourceColumn = false;
                    foreach (DiffNode diffNode in _nodes)
                        {
                        if (diffNode.IsResourceBacked)
                            {
                            showResourceColumn = true;
                            break;
                            }
                        }
                    _grid.Columns[0].Visible = showResourceColumn;
                    }
                finally
                    {
                    _grid.ResumeLayout();
                    Cursor.Current = oldCursor;
                    }
                }

            /// <summary>
            /// Orders nodes by ToInt of their status, with unchanged nodes first, then modified,
            /// new, and the rest.
            /// </summary>
            private static int CompareNodesByStatus(DiffNode x, DiffNode y)
                {
                int xPriority = ToInt(x.Status);
                int yPriority = ToInt(y.Status);
                return xPriority.CompareTo(yPriority);
                }

            /// <summary>
            /// Maps None to 0, Modified to 1, New to 2, and any other status, for example Deleted,
            /// to 3.
            /// </summary>
            private static int ToInt(DiffNodeStatus status)
                {
                int result = 3;
                if (status == DiffNodeStatus.None)
                    result = 0;
                else if (DiffNodeStatus.Modified == status)
                    result = 1;
                else if (DiffNodeStatus.New == status)
                    result = 2;
                return result;
                }

            /// <summary>
            /// Rebuilds the modified list from _allNodes so that it follows the latest order. It is
            /// cleared in place, so _nodes keeps pointing at this same list when modified-only is
            /// active.
            /// </summary>
            private void FillModifiedNodes()
                {
                _modifiedNodes.Clear();
                foreach (DiffNode node in _allNodes)
                    {
                    if (node.Status != DiffNodeStatus.None)
                        _modifiedNodes.Add(node);
                    }
                }

            #endregion

            #region IView Members
            /// <summary>
            /// Detaches from the shared grid, so that a disposed view no longer answers value
            /// requests or header clicks once another view owns the grid; the two images are owned
            /// by this view and released here.
            /// </summary>
            public void Dispose()
                {
                _grid.CellValueNeeded -= _onCellValueNeeded;
                _grid.ColumnHeaderMouseClick -= _onColumnHeaderClick;
                _emptyImage.Dispose();
                _resourceImage.Dispose();
                }
            #endregion

            #region Event Handlers

            /// <summary>
            /// Supplies one cell on demand. Rows map to _nodes by index and the instance pair is
            /// fetched through the comparer each time. The row header text and font are filled on
            /// the first request for that row. Column 0 shows the paperclip only for
            /// resource-backed nodes, column 1 shows the instance ID, and column 2 shows the status
            /// in the node's colours. Property columns use ValuesPresentation and keep the value
            /// pair in the cell Tag for the double-click dialog.
            /// </summary>
            private void grid_CellValueNeeded(object sender, DataGridViewCellValueEventArgs e)
                {
                if (_propertyNames == null)
                    return;

                DiffNode node = _nodes[e.RowIndex];
                ECKey nodeKey = ((ECKeyContext)node.Tag).Key;
                Pair<IECInstance> instancePair = _manager.Comparer.GetInstancePair(nodeKey);
                TextStyle nodeStyle = TextStyle.Get(node.Status);

                DataGridViewCell hCell = _grid.Rows[e.RowIndex].Cells[e.ColumnIndex];

                if (_grid.Rows[e.RowIndex].HeaderCell.Value == null)
                    {
                    _grid.Rows[e.RowIndex].HeaderCell.Value = node.Text;
                    _grid.Rows[e.RowIndex].HeaderCell.Style.Font = _fonts.GetFont(nodeStyle.FontStyle);
                    }

                if (e.ColumnIndex == 0)
                    {
                    if (node.IsResourceBacked)
                        {
                        e.Value = _resourceImage;
                        }
                    }
                else if (e.ColumnIndex == 1)
                    {
                    e.Value = nodeKey.InstanceId;
                    }
                else if (e.ColumnIndex == 2)
                    {
                    e.Value = Utility.GetStatusString(node.Status);
                    // Strikeout is masked off for the status cell only, so the status text stays
                    // readable while the row header keeps the node's full style.
                    hCell.Style.Font = _fonts.GetFont(nodeStyle.FontStyle & ~System.Drawing.FontStyle.Strikeout);
                    hCell.Style.ForeColor = nodeStyle.ForeColor;
                    }
                else if (e.ColumnIndex < _grid.Columns.Count)
                    {
                    // Example: column index 5 maps to _propertyNames[2], because the three common
                    // columns come first.
                    string propertyName = _propertyNames[e.ColumnIndex - CommonColumns.Count];
                    Pair<string> valuePair;
                    int lineCount;
                    bool equal;
                    e.Value = ValuesPresentation.GetValue(instancePair, propertyName, _manager.Options.ValuesOrientation, out lineCount, out valuePair, out equal);
                    hCell.Tag = valuePair;

                    // Difference styling applies only to objects present on both sides. New or
                    // deleted objects have a single side, and their state already shows in the
                    // status column.
                    if (!equal && node.Status != DiffNodeStatus.New && node.Status != DiffNodeStatus.Deleted)
                        {
                        TextStyle style;
                        // Differences that the manager's rules ignore get the Ignored style
                        // instead of the Modified style.
                        if (Utility.DifferenceIgnored(_manager, instancePair.Source[propertyName], instancePair.Target[propertyName]))
                            {
                            style = TextStyle.Ignored;
                            }
                        else
                            {
                            style = TextStyle.Modified;
                            }

                        hCell.Style.Font = _fonts.GetFont(style.FontStyle);
                        hCell.Style.ForeColor = style.ForeColor;
                        }
                    }
                }

            /// <summary>
            /// Clicking the status header toggles between status order and the default ordering of
            /// DiffNode. Either way, the modified list is rebuilt and all rows are requested again,
            /// so the visible order follows the new sort. List.Sort is not stable, so nodes with
            /// equal status can change places.
            /// </summary>
            private void grid_ColumnHeaderMouseClick(object sender, DataGridViewCellMouseEventArgs e)
                {
                if (e.ColumnIndex == 2)
                    {
                    DataGridViewColumnHeaderCell column = _grid.Columns[e.ColumnIndex].HeaderCell;
                    if (column.SortGlyphDirection == SortOrder.None)
                        {
                        column.SortGlyphDirection = SortOrder.Descending;
                        _allNodes.Sort(CompareNodesByStatus);
                        }
                    else
                        {
                        column.SortGlyphDirection = SortOrder.None;
                        _allNodes.Sort();
                        }
                    FillModifiedNodes();
                    _grid.Rows.Clear();
                    _grid.RowCount = _nodes.Count;
                    }
                }
            #endregion
            }

        /// <summary>
        /// Non-virtual grid for one object: one row per property in name order, with a target value
        /// column and a source value column. Rows whose values differ get a styled header font, and
        /// FilterPropertyRows later uses that font as its marker.
        /// </summary>
        private class InstancePairView : IView
            {
            #region Fields

            private bool _showOnlyModifiedProperties;
            private string _propertyFilter;
            private List<DataGridViewColumn> _columns;
            private DataGridView _grid;
            private DiffNode _selectedNode;
            private DiffManager _manager;
            private FontList _fonts;
            /// <summary>
            /// Target value column, created by the Columns getter; its Index is valid only after
            /// the columns have been added to the grid.
            /// </summary>
            private DataGridViewColumn _colInit;
            /// <summary>
            /// Source value column, created together with _colInit.
            /// </summary>
            private DataGridViewColumn _colNew;
            #endregion
            #region Constructor

            /// <summary>
            /// Builds the whole grid at once, with the filters given, because non-virtual rows have
            /// to exist before they can be hidden.
            /// </summary>
            public InstancePairView(DataGridView grid, DiffNode selectedNode, DiffManager manager, FontList fonts, bool showModifiedPropertiesOnly, string propertyFilter)
                {
                _selectedNode = selectedNode;
                _grid = grid;
                _fonts = fonts;
                _manager = manager;
                _showOnlyModifiedProperties = showModifiedPropertiesOnly;
                _propertyFilter = propertyFilter;

                FillGrid();
                }

            #endregion

            #region Public Properties

            public bool ShowOnlyModifiedProperties
                {
                get { return _showOnlyModifiedProperties; }
                set
                    {
                    if (value != _showOnlyModifiedProperties)
                        {
                        _showOnlyModifiedProperties = value;
                        FilterPropertyRows();
                        }
                    }
                }

            public string PropertyFilter
                {
                get { return _propertyFilter; }
                set
                    {
                    if (value != _propertyFilter)
                        {
                        _propertyFilter = value;
                        FilterPropertyRows();
                        }
                    }
                }
            #endregion

            #region Private Methods

            /// <summary>
            /// Clears the shared grid and adds this view's columns before reading _colInit.Index
            /// and _colNew.Index, because Columns creates those objects. The key comes from an
            /// ECKeyContext, or is the sync key of whichever side of a node pair exists. Each
            /// property row gets its target and source text and a context for the extensions;
            /// differing values are styled.
            /// </summary>
            private void FillGrid()
                {
                _grid.SuspendLayout();
                try
                    {
                    // A MultiInstanceView may have left the grid in virtual mode; rows here are
                    // filled directly.
                    _grid.VirtualMode = false;
                    _grid.Rows.Clear();
                    _grid.Columns.Clear();
                    _grid.Columns.AddRange(this.Columns.ToArray());

                    ECKey key;
                    if (_selectedNode.Tag is ECKeyContext)
                        {
                        key = ((ECKeyContext)_selectedNode.Tag).Key;
                        }
                    else if (_selectedNode.Tag is NodePairContext)
                        {
                        Pair<InstanceNode> nodePair = ((NodePairContext)_selectedNode.Tag).Pair;
                        key = _manager.Comparer.GetSyncKey(nodePair.Source != null ? nodePair.Source.Instance : nodePair.Target.Instance);
                        }
                    else
                        return;

                    Pair<IECInstance> instancePair = _manager.Comparer.GetInstancePair(key);
                    IECClass cls = instancePair.Source != null ? instancePair.Source.ClassDefinition : instancePair.Target.ClassDefinition;
                    List<string> propNames = new List<string>();
                    foreach (ECProperty prop in cls)
                        propNames.Add(prop.Name);

                    propNames.Sort();

                    foreach (string propName in propNames)
                        {
                        DataGridViewRow row = _grid.Rows[_grid.Rows.Add()];

                        string strVal;
                        int lineCount;
                        row.Cells[_colInit.Index].Value = ValuesPresentation.GetValue(instancePair.Target, propName, out strVal, out lineCount);

                        int lineCount2;
                        row.Cells[_colNew.Index].Value = ValuesPresentation.GetValue(instancePair.Source, propName, out strVal, out lineCount2);

                        // A multi-line struct or array text wraps in its cell, and AutoResizeRows
                        // in finally then grows the row to fit it.
                        if (lineCount2 > 1)
                            {
                            row.Cells[_colNew.Index].Style.WrapMode = DataGridViewTriState.True;
                            }
                        if (lineCount > 1)
                            {
                            row.Cells[_colInit.Index].Style.WrapMode = DataGridViewTriState.True;
                            }

                        DiffControlGridRowContext context = new DiffControlGridRowContext();
                        context.sourceInstance = instancePair.Source;
                        context.targetInstance = instancePair.Target;
                        context.propertyName = propName;

                        row.HeaderCell.Value = propName;
                        row.HeaderCell.Tag = context;
                        row.HeaderCell.ToolTipText = cls[propName].Description;
                        // Only objects present on both sides can differ. The comparison uses the
                        // formatted cell texts, so values that display alike count as equal.
                        if (instancePair.Source != null && instancePair.Target != null && !AreSameValue(row.Cells[_colNew.Index], row.Cells[_colInit.Index]))
                            {
                            TextStyle style;
                            if (Utility.DifferenceIgnored(_manager, instancePair.Source[propName], instancePair.Target[propName]))
                                {
                                style = TextStyle.Ignored;
                                }
                            else
                                {
                                style = TextStyle.Modified;
                                }

                            row.DefaultCellStyle.ForeColor = style.ForeColor;
                            // Setting the header font here is what marks the row as differing;
                            // rows left with a null header font count as unchanged in
                            // FilterPropertyRows.
                            row.HeaderCell.Style.Font = row.DefaultCellStyle.Font = _fonts.GetFont(style.FontStyle);
                            }
                        }
                    FilterPropertyRows();
                    }
                finally
                    {
                    _grid.Visible = true;
                    _grid.AutoResizeRows(System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells);
                    _grid.ResumeLayout();
                    }
                }

            /// <summary>
            /// Built once. With ValueRegardingTargetIsShown the source column comes first,
            /// otherwise the target column does; headers come from the manager's value labels.
            /// </summary>
            private List<DataGridViewColumn> Columns
                {
                get
                    {
                    if (_columns == null)
                        {
                        _colInit = new DataGridViewTextBoxColumn();
                        _colInit.HeaderText = _manager.Options.TargetValueLabel;
                        _colInit.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                        _colInit.SortMode = DataGridViewColumnSortMode.NotSortable;
                        _colNew = new DataGridViewTextBoxColumn();
                        _colNew.HeaderText = _manager.Options.SourceValueLabel;
                        _colNew.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
                        _colNew.SortMode = DataGridViewColumnSortMode.NotSortable;
                        if (_manager.Options.ValuesOrientation == ValuesOrientation.ValueRegardingTargetIsShown)
                            _columns = new List<DataGridViewColumn>(new DataGridViewColumn[] { _colNew, _colInit });
                        else
                            _columns = new List<DataGridViewColumn>(new DataGridViewColumn[] { _colInit, _colNew });
                        }
                    return _columns;
                    }
                }

            /// <summary>
            /// Hides a row if any one of three holds: modified-only is on, the row was not styled
            /// as differing, and the object is neither new nor deleted; its property name does not
            /// match the wildcard list; or an extension ignores it. Because &amp;&amp; binds
            /// tighter than ||, the first three tests form one group. Example: with modified-only
            /// on, an unchanged Length row of a modified object is hidden, while every row of a new
            /// object stays visible.
            /// </summary>
            private void FilterPropertyRows()
                {
                Regex filterRegEx = new Regex(WildCardsUtility.GetRegExpForWildCardList(PropertyFilter.ToUpper(System.Globalization.CultureInfo.InvariantCulture)));
                _grid.SuspendLayout();
                Cursor oldCursor = Cursor.Current;
                Cursor.Current = Cursors.WaitCursor;
                try
                    {
                    foreach (DataGridViewRow row in _grid.Rows)
                        {
                        DiffControlGridRowContext context = row.HeaderCell.Tag as DiffControlGridRowContext;
                        DiffControlFilterGridPropertyArgs e = DiffDetailsControl.GetCustomGridPropertyFilter(_manager, context);
                        if (ShowOnlyModifiedProperties && row.HeaderCell.Style.Font == null
                            && (((_selectedNode.Status & DiffNodeStatus.New) == 0) && ((_selectedNode.Status & DiffNodeStatus.Deleted) == 0))
                            || !filterRegEx.IsMatch(context.propertyName.ToUpper(System.Globalization.CultureInfo.InvariantCulture)) || e.Ignore)
                        {
                        row.Visible = false;
                        }
                        else
                            row.Visible = true;
                        }
                    }
                finally
                    {
                    _grid.ResumeLayout();
                    Cursor.Current = oldCursor;
                    }
                }

            /// <summary>
            /// Compares display text, so cells showing the same string, such as two struct type
            /// labels, count as the same.
            /// </summary>
            private bool AreSameValue(DataGridViewCell cell1, DataGridViewCell cell2)
                {
                return cell1.Value.ToString() == cell2.Value.ToString();
                }

            #endregion

            #region IView Members

            /// <summary>
            /// Nothing to release: this view attaches no grid handlers and owns no images, and the
            /// next view clears its rows and columns.
            /// </summary>
            public void Dispose()
                {
                }

            #endregion
            }

        /// <summary>
        /// Identifies one property of one source/target pair. It is stored on a column in the
        /// multi-instance grid and on a row header in the pair grid, and is read when asking
        /// extensions whether to hide that property.
        /// </summary>
        private class DiffControlGridRowContext
            {
            internal IECInstance sourceInstance;
            internal IECInstance targetInstance;
            internal string propertyName;
            }
        #endregion
        }
    }
