// Stand-in for the report renderer (CrystalDecisions.CrystalReports.Engine and
// CrystalDecisions.Windows.Forms): no report is rendered. A report file here is a plain XML
// definition of the tables and fields the report reads (<Report><Table name="..."><Field name="..."/>
// </Table></Report>); a ReportDocument loads it and holds the data set it is given, and the viewer
// shows that data set as it stands: every table on one page, a grid of its rows under its name.
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using System.Xml;

namespace CrystalDecisions.CrystalReports.Engine
{
    public class FieldDefinition
    {
        internal FieldDefinition(string name) { Name = name; }
        public string Name { get; private set; }
    }

    public class FieldDefinitions
    {
        private readonly List<FieldDefinition> m_fields = new List<FieldDefinition>();
        internal void Add(FieldDefinition field) { m_fields.Add(field); }
        public int Count { get { return m_fields.Count; } }
        public FieldDefinition this[int index] { get { return m_fields[index]; } }
    }

    public class Table
    {
        private readonly FieldDefinitions m_fields = new FieldDefinitions();
        internal Table(string name) { Name = name; }
        public string Name { get; private set; }
        public FieldDefinitions Fields { get { return m_fields; } }
    }

    public class Tables
    {
        private readonly List<Table> m_tables = new List<Table>();
        internal void Add(Table table) { m_tables.Add(table); }
        public int Count { get { return m_tables.Count; } }
        public Table this[int index] { get { return m_tables[index]; } }

        public Table this[string name]
        {
            get
            {
                Table table = m_tables.Find(t => string.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase));
                if (table == null)
                    throw new ArgumentException("The report has no table " + name, "name");
                return table;
            }
        }
    }

    public class Database
    {
        private readonly Tables m_tables = new Tables();
        public Tables Tables { get { return m_tables; } }
    }

    public class ReportDocument : IDisposable
    {
        private Database m_database = new Database();

        public Database Database { get { return m_database; } }
        public DataSet DataSource { get; private set; }

        /// <summary>Reads the report file's tables and fields.</summary>
        public void Load(string fileName)
        {
            XmlDocument document = new XmlDocument();
            document.XmlResolver = null;
            document.Load(fileName);
            if (document.DocumentElement == null || document.DocumentElement.LocalName != "Report")
                throw new InvalidOperationException("Not a report file: " + fileName);
            m_database = new Database();
            foreach (XmlElement tableElement in document.DocumentElement.GetElementsByTagName("Table"))
            {
                Table table = new Table(tableElement.GetAttribute("name"));
                foreach (XmlElement field in tableElement.GetElementsByTagName("Field"))
                    table.Fields.Add(new FieldDefinition(field.GetAttribute("name")));
                m_database.Tables.Add(table);
            }
        }

        public void SetDataSource(DataSet dataSet)
        {
            DataSource = dataSet;
        }

        /// <summary>Drops the loaded tables and data.</summary>
        public void Close()
        {
            m_database = new Database();
            DataSource = null;
        }

        public void Dispose() { }
    }
}

namespace CrystalDecisions.Shared
{
    internal static class NamespaceMarker { }
}

namespace CrystalDecisions.Windows.Forms
{
    using CrystalDecisions.CrystalReports.Engine;

    public class ViewerEventArgs : EventArgs
    {
        public bool Handled { get; set; }
    }

    public delegate void RefreshEventHandler(object source, ViewerEventArgs e);

    /// <summary>The page area of the viewer: a tab control whose one page shows every table of the data set, each under its name.</summary>
    public class PageView : Control
    {
        private readonly TabControl m_tabs = new TabControl();

        public PageView()
        {
            m_tabs.Dock = DockStyle.Fill;
            Controls.Add(m_tabs);
        }

        internal void Show(ReportDocument report)
        {
            m_tabs.TabPages.Clear();
            if (report == null || report.DataSource == null)
                return;
            TableLayoutPanel tables = new TableLayoutPanel();
            tables.Dock = DockStyle.Fill;
            tables.ColumnCount = 1;
            tables.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            foreach (DataTable table in report.DataSource.Tables)
            {
                Label name = new Label();
                name.Text = table.TableName;
                name.AutoSize = true;
                tables.RowStyles.Add(new RowStyle(SizeType.AutoSize));
                tables.Controls.Add(name, 0, tables.RowStyles.Count - 1);
                DataGridView grid = new DataGridView();
                grid.Dock = DockStyle.Fill;
                grid.ReadOnly = true;
                grid.AllowUserToAddRows = false;
                grid.DataSource = table;
                tables.RowStyles.Add(new RowStyle(SizeType.Percent, 100f / report.DataSource.Tables.Count));
                tables.Controls.Add(grid, 0, tables.RowStyles.Count - 1);
            }
            tables.RowCount = tables.RowStyles.Count;
            TabPage page = new TabPage("Main Report");
            page.Controls.Add(tables);
            m_tabs.TabPages.Add(page);
        }
    }

    public class CrystalReportViewer : UserControl
    {
        private readonly PageView m_pageView = new PageView();
        private readonly ToolStrip m_toolStrip = new ToolStrip();
        private object m_reportSource;

        public CrystalReportViewer()
        {
            m_pageView.Dock = DockStyle.Fill;
            ToolStripButton refresh = new ToolStripButton("Refresh");
            refresh.Name = "refreshButton";
            refresh.Click += delegate { OnReportRefresh(); };
            m_toolStrip.Items.Add(refresh);
            Controls.Add(m_pageView);
            Controls.Add(m_toolStrip);
        }

        public event RefreshEventHandler ReportRefresh;

        /// <summary>The report shown (a ReportDocument); setting it shows its data set.</summary>
        public object ReportSource
        {
            get { return m_reportSource; }
            set
            {
                m_reportSource = value;
                m_pageView.Show(value as ReportDocument);
            }
        }

        public int ActiveViewIndex { get; set; }
        public bool DisplayGroupTree { get; set; }
        public string SelectionFormula { get; set; }
        public string ViewTimeSelectionFormula { get; set; }
        public bool ShowGroupTreeButton { get; set; }
        public bool ShowGotoPageButton { get; set; }
        public bool ShowPrintButton { get; set; }
        public bool ShowExportButton { get; set; }

        private void OnReportRefresh()
        {
            if (ReportRefresh != null)
                ReportRefresh(this, new ViewerEventArgs());
        }
    }
}
