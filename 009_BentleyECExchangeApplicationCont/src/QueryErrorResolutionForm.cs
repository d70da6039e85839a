using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Forms;
using Bentley.ECExchange;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Lists the child queries whose relationship broke when their parent query changed, and asks
    /// for each whether to delete the query or only break its dependency.
    /// </summary>
    internal class QueryErrorResolutionForm : Form
        {
        private Label labelMessage;
        private DataGridView grid;

        public QueryErrorResolutionForm ()
            {
            labelMessage = new Label ();
            grid = new DataGridView ();
            labelMessage.SetBounds (12, 12, 400, 34);
            grid.SetBounds (12, 52, 400, 160);
            grid.AllowUserToAddRows = grid.AllowUserToDeleteRows = false;
            grid.RowHeadersVisible = false;
            grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            grid.Columns.Add (new DataGridViewTextBoxColumn { HeaderText = LocalizedStrings.Query, ReadOnly = true });
            DataGridViewComboBoxColumn resolution = new DataGridViewComboBoxColumn { HeaderText = LocalizedStrings.Error };
            resolution.Items.AddRange (LocalizedStrings.DeleteQuery, LocalizedStrings.BreakDependency);
            grid.Columns.Add (resolution);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.SetBounds (256, 222, 75, 25);
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds (337, 222, 75, 25);
            ClientSize = new System.Drawing.Size (424, 259);
            Controls.AddRange (new Control[] { labelMessage, grid, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            }

        public List<Query> BrokenQueries { get; set; }
        public Query ParentQuery { get; set; }

        /// <summary>The chosen resolution of each broken query, by name.</summary>
        public Dictionary<String, QueryErrorResolution> Resolutions
            {
            get
                {
                Dictionary<String, QueryErrorResolution> result = new Dictionary<String, QueryErrorResolution> ();
                foreach (DataGridViewRow row in grid.Rows)
                    result[(string)row.Cells[0].Value] = LocalizedStrings.DeleteQuery == (string)row.Cells[1].Value
                        ? QueryErrorResolution.RemoveQuery : QueryErrorResolution.RemoveDependency;
                return result;
                }
            }

        protected override void OnLoad (EventArgs e)
            {
            base.OnLoad (e);
            Text = LocalizedStrings.Error;
            labelMessage.Text = String.Format (CultureInfo.InvariantCulture, LocalizedStrings.ChangesInQuery0EntailedErrorsInChildQueriesRelationships,
                                               null == ParentQuery ? "" : ParentQuery.Name);
            grid.Rows.Clear ();
            foreach (Query query in BrokenQueries)
                grid.Rows.Add (query.Name, LocalizedStrings.BreakDependency);
            }
        }
    }
