// Stand-in for the maker's EC grid (Bentley.EC.Controls' ECGridControl and ExportUtility,
// Bentley.EC.Presentation.Controller's content model): a content model read from the persistence
// service for a content group's queries, shown in a DataGridView (one column a field, one row an
// instance); edited cells are written back to the instances and committed as one change set; the
// model reloads; the controller exports the grid's content to a CSV file.
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Bentley.EC.Controls;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Instance;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Controls
{
    public class ECGridControl : UserControl
    {
        private readonly DataGridView m_grid = new DataGridView();

        public ECGridControl()
        {
            m_grid.Dock = DockStyle.Fill;
            m_grid.AllowUserToAddRows = false;
            m_grid.AllowUserToDeleteRows = false;
            Controls.Add(m_grid);
        }

        public DataGridView Grid { get { return m_grid; } }
        public Image FilterImage { get; set; }
        public bool FilterVisible { get; set; }
        public Image ModifiedImage { get; set; }
        public bool PagingControlVisible { get; set; }
        public bool ShowFilterImage { get; set; }
        public bool ShowModifiedImage { get; set; }
        public bool ShowRowNumbers { get; set; }
        public bool ShowSyntaxGuidanceMenuForFilters { get; set; }
        public object SyntaxGuidanceMenuRequestHandler { get; set; }
        public object TableModel { get; set; }
    }

    public static class ExportUtility
    {
        /// <summary>Writes the table as CSV: a header of the column captions, then one line a row, fields quoted where needed.</summary>
        public static void ExportToCSV(DataTable table, string fileName)
        {
            StringBuilder text = new StringBuilder();
            List<string> fields = new List<string>();
            foreach (DataColumn column in table.Columns)
                fields.Add(Quote(column.Caption));
            text.AppendLine(string.Join(",", fields.ToArray()));
            foreach (DataRow row in table.Rows)
            {
                fields.Clear();
                foreach (DataColumn column in table.Columns)
                    fields.Add(Quote(Convert.ToString(row[column], CultureInfo.InvariantCulture)));
                text.AppendLine(string.Join(",", fields.ToArray()));
            }
            File.WriteAllText(fileName, text.ToString(), Encoding.UTF8);
        }

        private static string Quote(string field)
        {
            if (field.IndexOfAny(new[] { ',', '"', '\r', '\n' }) < 0)
                return field;
            return "\"" + field.Replace("\"", "\"\"") + "\"";
        }
    }
}

namespace Bentley.EC.Presentation.Controller
{
    /// <summary>Gives a content model: the contents of a group.</summary>
    public abstract class ContentModelAdapter
    {
        public abstract ContentServicePageableContainer GetModel();
        public abstract RepositoryConnection Connection { get; }
    }

    /// <summary>The instances of the group's queries from the persistence service.</summary>
    public class PersistenceServiceContentModelAdapter : ContentModelAdapter
    {
        private readonly ContentGroup m_group;
        private readonly RepositoryConnection m_connection;
        private readonly int m_pageSize;

        public PersistenceServiceContentModelAdapter(ContentGroup group, RepositoryConnection connection, int pageSize)
        {
            m_group = group;
            m_connection = connection;
            m_pageSize = pageSize;
            m_group.GenerateFieldsFromQuery();
        }

        public override RepositoryConnection Connection { get { return m_connection; } }

        public override ContentServicePageableContainer GetModel()
        {
            List<IECInstance> instances = new List<IECInstance>();
            foreach (ECQuery query in m_group.Queries)
                using (QueryResults results = PersistenceServiceFactory.GetService().ExecuteQuery(m_connection, query, m_pageSize, null))
                    instances.AddRange(results);
            return new ContentServicePageableContainer(m_connection, instances.Count, m_pageSize, instances, m_group);
        }
    }

    public class ContentModelObserver : IDisposable
    {
        private readonly ContentModelAdapter m_adapter;

        protected ContentModelObserver(ContentModelAdapter adapter)
        {
            m_adapter = adapter;
        }

        public ContentModelAdapter ModelAdapter { get { return m_adapter; } }
        public ContentServicePageableContainer PageableContainer { get; protected set; }
        public bool DisableExportFunctionality { get; set; }

        public virtual void ReloadModel()
        {
            if (PageableContainer != null)
                PageableContainer.Dispose();
            PageableContainer = m_adapter.GetModel();
        }

        public virtual void CommitChangeSet()
        {
        }

        public virtual void Dispose()
        {
            if (PageableContainer != null)
                PageableContainer.Dispose();
            PageableContainer = null;
        }
    }

    /// <summary>Shows the model in a grid; edited cells are set on their instances and committed on CommitChangeSet.</summary>
    public class ContentModelObserverGrid : ContentModelObserver
    {
        private readonly ECGridControl m_grid;
        private readonly DataTable m_table = new DataTable();
        private readonly List<IECInstance> m_modified = new List<IECInstance>();
        private readonly List<IECInstance> m_rowInstances = new List<IECInstance>();

        private ContentModelObserverGrid(ContentModelAdapter adapter, ECGridControl grid) : base(adapter)
        {
            m_grid = grid;
            m_table.Locale = CultureInfo.CurrentCulture;
            m_table.ColumnChanged += OnColumnChanged;
        }

        public static ContentModelObserverGrid Observe(ContentModelAdapter adapter, ECGridControl grid)
        {
            ContentModelObserverGrid observer = new ContentModelObserverGrid(adapter, grid);
            observer.ReloadModel();
            return observer;
        }

        internal DataTable Table { get { return m_table; } }

        public override void ReloadModel()
        {
            base.ReloadModel();
            m_modified.Clear();
            m_table.ColumnChanged -= OnColumnChanged;
            m_table.Rows.Clear();
            m_table.Columns.Clear();
            m_rowInstances.Clear();
            foreach (FieldDisplayInfo field in PageableContainer.ContentGroup.FieldDisplayInfos)
                m_table.Columns.Add(field.Name, typeof(string)).Caption = field.DisplayLabel;
            for (int i = 0; i < PageableContainer.Count; i++)
            {
                IECInstance instance = PageableContainer.GetElementAsECInstance(i);
                DataRow row = m_table.NewRow();
                m_rowInstances.Add(instance);
                foreach (FieldDisplayInfo field in PageableContainer.ContentGroup.FieldDisplayInfos)
                {
                    IECPropertyValue value = instance.GetPropertyValue(field.PropertyAccessor);
                    if (value != null && !value.IsNull)
                        row[field.Name] = value.StringValue;
                }
                m_table.Rows.Add(row);
            }
            m_table.AcceptChanges();
            m_table.ColumnChanged += OnColumnChanged;
            m_grid.Grid.DataSource = null;
            m_grid.Grid.DataSource = m_table;
            foreach (DataGridViewColumn column in m_grid.Grid.Columns)
                column.HeaderText = m_table.Columns[column.DataPropertyName].Caption;
        }

        private void OnColumnChanged(object sender, DataColumnChangeEventArgs e)
        {
            IECInstance instance = m_rowInstances[m_table.Rows.IndexOf(e.Row)];
            IECPropertyValue value = instance.GetPropertyValue(e.Column.ColumnName);
            if (value == null)
                return;
            value.StringValue = e.ProposedValue == DBNull.Value ? null : Convert.ToString(e.ProposedValue, CultureInfo.CurrentCulture);
            if (!m_modified.Contains(instance))
                m_modified.Add(instance);
        }

        /// <summary>Commits the edited instances as one change set through the persistence service.</summary>
        public override void CommitChangeSet()
        {
            if (m_modified.Count == 0)
                return;
            using (ChangeSet changeSet = new ChangeSet())
            {
                foreach (IECInstance instance in m_modified)
                    changeSet.Add(instance, ChangeSetElementState.Modified);
                PersistenceServiceFactory.GetService().CommitChangeSet(ModelAdapter.Connection, changeSet, "Grid edits", null);
            }
            m_modified.Clear();
            m_table.AcceptChanges();
        }
    }

    public class ContentModelController
    {
        protected ContentModelController(ContentModelObserver observer)
        {
            Observer = observer;
        }

        public ContentModelObserver Observer { get; private set; }

        public virtual void ExportContent()
        {
        }
    }

    /// <summary>Exports the grid's content to a CSV file the user names.</summary>
    public class ContentModelControllerGrid : ContentModelController
    {
        private ContentModelControllerGrid(ContentModelObserverGrid observer) : base(observer) { }

        public static ContentModelControllerGrid Control(ContentModelObserverGrid observer, bool readOnly)
        {
            return new ContentModelControllerGrid(observer);
        }

        /// <summary>Writes the content to the file (CSV) without asking.</summary>
        public void ExportContent(string fileName)
        {
            DataTable table = ((ContentModelObserverGrid)Observer).Table.Copy();
            ExportUtility.ExportToCSV(table, fileName);
        }

        public override void ExportContent()
        {
            if (Observer.DisableExportFunctionality)
                return;
            using (SaveFileDialog dialog = new SaveFileDialog())
            {
                dialog.Filter = "CSV (*.csv)|*.csv";
                if (dialog.ShowDialog() == DialogResult.OK)
                    ExportContent(dialog.FileName);
            }
        }
    }
}
