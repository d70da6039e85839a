using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Controls;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Reporting.CrystalReports;
using Bentley.EC.Reporting.Grid;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using CrystalDecisions.CrystalReports.Engine;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>019 reports window and server with its template plug-ins 017 (report file) and 018 (grid).</summary>
    [Collection("WinForms")]
    public class ReportingTests : IDisposable
    {
        /// <summary>The host's plug-in: pumps (NAME, FLOW, STATUS) in memory.</summary>
        private sealed class Plant : PersistenceProvider
        {
            public readonly ECSchema Schema = new ECSchema("Plant", 1, 0, "plant");
            public readonly List<IECInstance> Instances = new List<IECInstance>();

            public Plant()
            {
                ECClass pump = new ECClass("PUMP");
                foreach (string name in new[] { "NAME", "FLOW", "STATUS" })
                    pump.Add(new ECProperty(name, Bentley.ECObjects.ECObjects.StringType));
                Schema.AddClass(pump);
                foreach (string[] values in new[] { new[] { "P-101", "120", "running" }, new[] { "P-102", "80", "stopped" } })
                {
                    IECInstance instance = pump.CreateInstance();
                    instance.InstanceId = values[0];
                    instance["NAME"].StringValue = values[0];
                    instance["FLOW"].StringValue = values[1];
                    instance["STATUS"].StringValue = values[2];
                    Instances.Add(instance);
                }
            }

            public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) { return new ECPluginIdentifier("Test.Plant", "Plant"); }
            public override string[] GetLocalSchemaNames(RepositoryConnection connection) { return new[] { Schema.FullName }; }
            public override IECSchema GetSchema(RepositoryConnection connection, string schemaFullName) { return schemaFullName == Schema.FullName ? Schema : null; }

            public override QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
            {
                List<IECInstance> found = Instances.FindAll(i => query.SearchClasses.Any(s => i.ClassDefinition.Is(s.Class)));
                return new QueryResults(connection, found.Count, pageSize, new ForwardCursorDataSupplier<IECInstance>(found), query);
            }

            public override void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
            {
                foreach (IECInstance instance in changeSet)
                    Committed.Add(instance["NAME"].StringValue + "=" + instance["FLOW"].StringValue);
            }

            public readonly List<string> Committed = new List<string>();
            public override void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters) { }
            public override void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters) { }

            public string QueryXml(params string[] properties)
            {
                ECQuery query = new ECQuery();
                query.AddSearchClass(Schema["PUMP"]);
                query.SelectClause.SelectAllProperties = false;
                foreach (string property in properties)
                    query.SelectClause.SelectedProperties.Add(Schema["PUMP"][property]);
                StringWriter text = new StringWriter();
                using (XmlWriter writer = XmlWriter.Create(text, new XmlWriterSettings { OmitXmlDeclaration = true }))
                    query.WriteXml(writer, null);
                return text.ToString();
            }
        }

        private static readonly Plant s_plant = new Plant();
        private readonly string m_folder = Path.Combine(Path.GetTempPath(), "reporting-" + Guid.NewGuid().ToString("N"));
        private readonly RepositoryConnection m_data;
        private ECReportServer m_server;

        static ReportingTests()
        {
            PersistenceServiceFactory.GetService().AddProvider(s_plant);
        }

        public ReportingTests()
        {
            Directory.CreateDirectory(m_folder);
            m_data = new RepositoryConnection(new ECSession(), new RepositoryIdentifier("Test.Plant", "memory://plant", "Plant", null, ""), null, "");
            OpenWindow();
        }

        public void Dispose()
        {
            foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                form.Close();
            ECReportServer.CloseReportServer();
            Directory.Delete(m_folder, true);
        }

        private string ReportFile { get { return Path.Combine(m_folder, "Reports.xml"); } }

        private void OpenWindow()
        {
            Configurations.ReportLocation = ReportFile;
            ECReportUI.ECReportPresentationForm(m_data, false).Show();
            m_server = ECReportServer.Instance;
        }

        private IECReportTemplateFactory Factory(string name)
        {
            return m_server.TemplateFactories.First(f => f.GetType().Name == name);
        }

        private string AddCategory(string name)
        {
            IECInstance instance = m_server.ReportSchema["REPORT_CATEGORY"].CreateInstance();
            instance["CATEGORY_NAME"].StringValue = name;
            instance["DISPLAY_LABEL"].StringValue = name;
            ECReportCategory category = new ECReportCategory(instance);
            category.BaseCategory = m_server.Categories.First(c => c.BaseCategory == null);
            m_server.AddCategory(category);
            return instance.InstanceId;
        }

        private string AddFileTemplate(string location)
        {
            IECInstance instance = m_server.ReportSchema["CRYSTAL_REPORT_TEMPLATE"].CreateInstance();
            instance["TEMPLATE_NAME"].StringValue = "Pumps file";
            instance["TEMPLATE_LOCATION"].StringValue = location;
            m_server.AddTemplate(Factory("CrystalReportTemplateFactory").GetReportTemplateFromInstance(instance));
            return instance.InstanceId;
        }

        private string AddGridTemplate()
        {
            IECReportTemplate template = Factory("GridReportTemplateFactory").DefaultTemplate;
            m_server.AddTemplate(template);
            return template.Instance.InstanceId;
        }

        private string AddReport(string categoryId, string name, string query, params string[] templateIds)
        {
            IECInstance instance = m_server.ReportSchema["REPORT"].CreateInstance();
            instance["NAME"].StringValue = name;
            instance["DISPLAY_LABEL"].StringValue = name;
            instance["ECQUERY_DEFINITION"].StringValue = query;
            ECReport report = new ECReport(instance);
            report.Category = m_server.GetCategoryById(categoryId);
            foreach (string id in templateIds)
                report.SupportedTemplates.Add(m_server.GetTemplateById(id));
            report.DefaultTemplate = m_server.GetTemplateById(templateIds[0]);
            m_server.AddReport(report);
            return instance.InstanceId;
        }

        private string WriteReportFile(string fields)
        {
            string path = Path.Combine(m_folder, "Pumps.rpt");
            File.WriteAllText(path, "<Report><Table name=\"PUMP\">" + fields + "</Table></Report>");
            return path;
        }

        private void Select(string className, string instanceId)
        {
            NavNode node = NavigationServiceFactory.GetService().GetNodeFromKey(m_server.ReportsConnection,
                new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", className, instanceId));
            ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.SelectNode(m_server.ReportsConnection, node);
        }

        [Fact]
        public void ReportsAndCategoriesAreKeptInTheReportFileAndShownInTheTree()
        {
            string pumps = AddCategory("Pumps");
            string archive = AddCategory("Archive");
            string grid = AddGridTemplate();
            string report = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME", "FLOW"), grid);

            // Copy from the tree, paste into Archive: a second report with the same name and templates.
            ECReportUI.CurrentECReportPresentationForm.Refresh();
            Select("REPORT", report);
            Assert.Same(m_server.GetReportById(report).Instance, ECReportUI.LastSelectedReport.Instance);
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Copy", null);
            Select("REPORT_CATEGORY", archive);
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Paste", null);
            IECReport pasted = m_server.GetCategoryById(archive).Reports.Single();
            Assert.Equal("PumpList", pasted.Name);
            Assert.NotEqual(report, pasted.Instance.InstanceId);
            Assert.Equal(grid, pasted.DefaultTemplate.Instance.InstanceId);

            // A new window reads the same file back.
            m_server.DeleteReport(pasted);
            ECReportServer.CloseReportServer();
            OpenWindow();
            IECReportCategory category = m_server.GetCategoryById(pumps);
            Assert.Equal("PumpList", category.Reports.Single().Name);
            Assert.Equal("Reports", category.BaseCategory.Name);
            Assert.Empty(m_server.GetCategoryById(archive).Reports);
            TreeView tree = ECReportUI.CurrentECReportPresentationForm.CurrentNavigationControl.Controls.OfType<TreeView>().Single();
            tree.Nodes[0].ExpandAll();
            Assert.Equal(new[] { "Pumps", "Archive" }, tree.Nodes[0].Nodes.Cast<TreeNode>().Select(n => n.Text));
            Assert.Equal("PumpList", tree.Nodes[0].Nodes[0].Nodes[0].Text);

            // Deleting a category deletes its reports.
            m_server.DeleteCategory(m_server.GetCategoryById(pumps));
            Assert.Null(m_server.GetReportById(report));
            Assert.DoesNotContain("PumpList", File.ReadAllText(ReportFile));
        }

        [Fact]
        public void CopyingACategoryClonesItsReportsAndKeepsTheOriginals()
        {
            string pumps = AddCategory("Pumps");
            string archive = AddCategory("Archive");
            string report = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME"), AddGridTemplate());
            ECReportUI.CurrentECReportPresentationForm.Refresh();

            Select("REPORT_CATEGORY", pumps);
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Copy", null);
            Select("REPORT_CATEGORY", archive);
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Paste", null);

            Assert.Equal(report, m_server.GetCategoryById(pumps).Reports.Single().Instance.InstanceId);
            IECReport copy = m_server.GetCategoryById(archive).Subcategories.Single(c => c.Name == "Pumps").Reports.Single();
            Assert.Equal("PumpList", copy.Name);
            Assert.NotEqual(report, copy.Instance.InstanceId);
        }

        [Fact]
        public void CommandsAddACategoryMoveAReportAndDeleteIt()
        {
            string pumps = AddCategory("Pumps");
            string report = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME"), AddGridTemplate());
            string root = m_server.Categories.First(c => c.BaseCategory == null).Instance.InstanceId;
            AUICommandExecutor commands = AUICommandExecutor.GetInstance();
            ECReportUI.CurrentECReportPresentationForm.Refresh();

            // New category under the selected one, named in its dialog.
            Select("REPORT_CATEGORY", root);
            Answer(form => form.GetType().Name == "EditCategoryForm", form =>
            {
                PropertyGrid grid = GeoCoordinatesTests.Find<PropertyGrid>(form).Single();
                var properties = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject);
                properties["CATEGORY_NAME"].SetValue(grid.SelectedObject, "Tanks");
                properties["DISPLAY_LABEL"].SetValue(grid.SelectedObject, "Tanks");
                GeoCoordinatesTests.Find<Button>(form).Single(b => b.Name == "okButton").PerformClick();
            });
            Assert.True(commands.ExecuteCommand(m_server.Connection, "NewCategory", null));
            IECReportCategory tanks = m_server.Categories.Single(c => c.Name == "Tanks");
            Assert.Equal(root, tanks.BaseCategory.Instance.InstanceId);

            // Cut the report, paste it into Tanks: it leaves Pumps.
            Select("REPORT", report);
            commands.ExecuteCommand(m_server.Connection, "Cut", null);
            Select("REPORT_CATEGORY", tanks.Instance.InstanceId);
            commands.ExecuteCommand(m_server.Connection, "Paste", null);
            Assert.Empty(m_server.GetCategoryById(pumps).Reports);
            IECReport moved = m_server.GetCategoryById(tanks.Instance.InstanceId).Reports.Single();
            Assert.Equal("PumpList", moved.Name);

            // Delete it, confirmed in the message box.
            Select("REPORT", moved.Instance.InstanceId);
            Answer(form => GeoCoordinatesTests.Find<Button>(form).Any(b => b.Text.Replace("&", "") == "Yes"),
                form => GeoCoordinatesTests.Find<Button>(form).First(b => b.Text.Replace("&", "") == "Yes").PerformClick());
            commands.ExecuteCommand(m_server.Connection, "Delete", null);
            Assert.Empty(m_server.Reports);
            Assert.DoesNotContain("PumpList", File.ReadAllText(ReportFile));
        }

        [Fact]
        public void PastingACutReportIntoItsOwnCategoryShowsTheMessageWithItsName()
        {
            string pumps = AddCategory("Pumps");
            string report = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME"), AddGridTemplate());
            ECReportUI.CurrentECReportPresentationForm.Refresh();
            Select("REPORT", report);
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Cut", null);
            Select("REPORT_CATEGORY", pumps);
            string shown = null;
            Answer(form => form.GetType().Name == "MessageBoxForm", form =>
            {
                shown = (string)form.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(form);
                GeoCoordinatesTests.Find<Button>(form).First().PerformClick();
            });
            AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, "Paste", null);
            Assert.Contains("'PumpList'", shown);
            Assert.Equal(report, m_server.GetCategoryById(pumps).Reports.Single().Instance.InstanceId);
        }

        [Fact]
        public void EditReportDialogOpensWithTheDefaultTemplateTypeInBold()
        {
            string report = AddReport(AddCategory("Pumps"), "PumpList", s_plant.QueryXml("NAME"), AddGridTemplate());
            DataGridView types = null;
            Answer(form => form is EditReportForm, form =>
            {
                types = GeoCoordinatesTests.Find<DataGridView>(form).Single(g => g.Name == "templateTypeGrid");
                GeoCoordinatesTests.Find<Button>(form).Single(b => b.Name == "cancelButton").PerformClick();
            });
            Assert.Null(ECReportUI.ShowEditReportForm(m_server.GetReportById(report), "Edit Report"));
            Assert.Equal("Grid Templates", types.Rows.Cast<DataGridViewRow>().Single(r => r.DefaultCellStyle.Font != null && r.DefaultCellStyle.Font.Bold).Cells[0].Value);
        }

        /// <summary>Acts on the next modal window that matches, as the user does.</summary>
        private static void Answer(Func<Form, bool> match, Action<Form> act)
        {
            Timer answer = new Timer { Interval = 100 };
            answer.Tick += delegate
            {
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && match(f));
                if (dialog == null)
                    return;
                answer.Stop();
                act(dialog);
            };
            answer.Start();
        }

        [Fact]
        public void EditingAReportChangesItsQueryTemplatesAndDefault()
        {
            string pumps = AddCategory("Pumps");
            string grid = AddGridTemplate();
            string file = AddFileTemplate(WriteReportFile("<Field name=\"NAME\"/>"));
            string id = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME"), grid);

            IECReport report = m_server.GetReportById(id);
            Assert.Equal(new[] { "NAME" }, report.Query.SelectClause.SelectedProperties.Select(p => p.Name));
            report.Instance["ECQUERY_DEFINITION"].StringValue = s_plant.QueryXml("NAME", "STATUS");
            report.Instance["DESCRIPTION"].StringValue = "with status";
            report.SupportedTemplates.Clear();
            report.SupportedTemplates.Add(m_server.GetTemplateById(file));
            report.DefaultTemplate = m_server.GetTemplateById(file);
            m_server.UpdateReport(report);

            report = m_server.GetReportById(id);
            Assert.Equal("with status", report.Description);
            Assert.Equal(new[] { "NAME", "STATUS" }, report.Query.SelectClause.SelectedProperties.Select(p => p.Name));
            Assert.Equal(new[] { file }, report.SupportedTemplates.Select(t => t.Instance.InstanceId));
            Assert.Equal(file, report.DefaultTemplate.Instance.InstanceId);
        }

        [Fact]
        public void EditQueryKeepsTheChosenClassWithEachOfItsProperties()
        {
            IECInstance instance = m_server.ReportSchema["REPORT"].CreateInstance();
            Timer choose = new Timer { Interval = 100 };
            choose.Tick += delegate
            {
                QueryForm form = Application.OpenForms.OfType<QueryForm>().FirstOrDefault();
                if (form == null)
                    return;
                choose.Stop();
                CheckedListBox classes = GeoCoordinatesTests.Find<CheckedListBox>(form).Single();
                classes.SetItemChecked(classes.Items.Cast<string>().ToList().FindIndex(item => item.EndsWith("PUMP", StringComparison.OrdinalIgnoreCase)), true);
                GeoCoordinatesTests.Find<Button>(form).Single(b => b.Name == "okButton").PerformClick();
            };
            choose.Start();
            instance["ECQUERY_DEFINITION"].StringValue = (string)new EditQuery().EditValue(null, null, null, instance["ECQUERY_DEFINITION"], null);

            ECQuery query = new ECReport(instance).Query;
            Assert.Equal("PUMP", query.SearchClasses.Single().Class.Name);
            Assert.False(query.SelectClause.SelectAllProperties);
            Assert.Equal(new[] { "NAME", "FLOW", "STATUS" }, query.SelectClause.SelectedProperties.Select(p => p.Name));
        }

        [Fact]
        public void ReportsRunThroughTheirTemplatesFactories()
        {
            string pumps = AddCategory("Pumps");
            string grid = AddGridTemplate();
            string file = AddFileTemplate(WriteReportFile("<Field name=\"NAME\"/><Field name=\"FLOW\"/>"));
            IECReport report = m_server.GetReportById(AddReport(pumps, "PumpList", s_plant.QueryXml("NAME", "FLOW"), grid, file));

            m_server.GenerateReport(report, report.DefaultTemplate, null);
            QueryResultsForm gridForm = Application.OpenForms.OfType<QueryResultsForm>().Single();
            DataGridView gridView = gridForm.ContainedReport.Controls.OfType<ECGridControl>().Single().Grid;
            Assert.Equal(new[] { "P-101", "P-102" }, gridView.Rows.Cast<DataGridViewRow>().Select(r => r.Cells["NAME"].Value));

            m_server.GenerateReport(report, m_server.GetTemplateById(file), null);
            CrystalReportForm fileForm = Application.OpenForms.OfType<CrystalReportForm>().Single();
            Assert.True(fileForm.ContainedReport.IsDataPresent());
        }

        [Fact]
        public void GridSavesEditedCellsAndRefreshes()
        {
            ECQuery query = new ECQuery();
            query.AddSearchClass(s_plant.Schema["PUMP"]);
            GridReport report = new GridReport(m_data, m_server.ReportsConnection, query);
            DataGridView grid = report.Controls.OfType<ECGridControl>().Single().Grid;
            ToolStrip tools = report.Controls.OfType<ToolStrip>().Single();
            grid.Rows[0].Cells["FLOW"].Value = "130";
            s_plant.Committed.Clear();
            tools.Items["m_toolStripSaveButton"].PerformClick();
            Assert.Equal(new[] { "P-101=130" }, s_plant.Committed);

            s_plant.Instances[1]["FLOW"].StringValue = "85";
            tools.Items["m_toolStripRefreshButton"].PerformClick();
            grid = report.Controls.OfType<ECGridControl>().Single().Grid;
            Assert.Equal("85", grid.Rows[1].Cells["FLOW"].Value);
            s_plant.Instances[0]["FLOW"].StringValue = "120";
            s_plant.Instances[1]["FLOW"].StringValue = "80";
        }

        [Fact]
        public void ReportMenuExportsTheResultsToCsvAndSpreadsheet()
        {
            string pumps = AddCategory("Pumps");
            string report = AddReport(pumps, "PumpList", s_plant.QueryXml("NAME", "FLOW"), AddGridTemplate());
            NavNode node = NavigationServiceFactory.GetService().GetNodeFromKey(m_server.ReportsConnection,
                new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", "REPORT", report));
            AUICommandItem export = AUICommandManager.GetInstance().GetCommandItems(m_data.Session, node, null).Single(i => i.CommandId == "Export");

            string csv = Path.Combine(m_folder, "pumps.csv");
            SaveAs(csv);
            Assert.True(AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, export.CommandId, export.CommandArgs));
            Assert.Equal(new[] { "NAME,FLOW", "P-101,120", "P-102,80" }, File.ReadAllLines(csv));

            string xlsx = Path.Combine(m_folder, "pumps.xlsx");
            SaveAs(xlsx);
            Assert.True(AUICommandExecutor.GetInstance().ExecuteCommand(m_server.Connection, export.CommandId, export.CommandArgs));
            XmlDocument book = new XmlDocument();
            book.Load(xlsx);
            XmlNamespaceManager ns = new XmlNamespaceManager(book.NameTable);
            ns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet");
            Assert.Equal(new[] { "NAME", "FLOW", "P-101", "120", "P-102", "80" },
                book.SelectNodes("//ss:Data", ns).Cast<XmlNode>().Select(n => n.InnerText));
            Assert.Equal("bold", ((XmlElement)book.SelectSingleNode("//ss:Row", ns)).GetAttribute("StyleID", ns.LookupNamespace("ss")));
        }

        /// <summary>Answers the next save dialog with the file name, as a user types it and presses Save.</summary>
        private static void SaveAs(string fileName)
        {
            Timer answer = new Timer { Interval = 100 };
            answer.Tick += delegate
            {
                Form dialog = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Modal && f.Text == "Save As");
                if (dialog == null)
                    return;
                answer.Stop();
                GeoCoordinatesTests.Find<ComboBox>(dialog).First(c => c.Text.Length == 0).Text = fileName;
                GeoCoordinatesTests.Find<Button>(dialog).First(b => b.Text == "Save").PerformClick();
            };
            answer.Start();
        }

        [Fact]
        public void FileTemplateIsAddedThroughItsEditForm()
        {
            string path = WriteReportFile("<Field name=\"NAME\"/>");
            IECReportMultiTemplateSupport factory = (IECReportMultiTemplateSupport)Factory("CrystalReportTemplateFactory");
            Timer fill = new Timer { Interval = 100 };
            fill.Tick += delegate
            {
                Form form = Application.OpenForms.OfType<EditCrystalReportTemplateForm>().FirstOrDefault();
                if (form == null)
                    return;
                fill.Stop();
                PropertyGrid grid = GeoCoordinatesTests.Find<PropertyGrid>(form).Single();
                var properties = System.ComponentModel.TypeDescriptor.GetProperties(grid.SelectedObject);
                properties["TEMPLATE_NAME"].SetValue(grid.SelectedObject, "Pumps file");
                properties["TEMPLATE_LOCATION"].SetValue(grid.SelectedObject, path);
                ((Button)form.Controls["okButton"]).PerformClick();
            };
            fill.Start();
            IECReportTemplate template = factory.EditTemplate(null);
            Assert.Equal("Pumps file", template.Name);
            Assert.Equal(path, ((IECCrystalReportTemplate)template).TemplateLocation);
        }

        [Fact]
        public void FileTemplateNeedsTheReportFileAndFieldsTheQuerySelects()
        {
            IECReportTemplateFactory factory = Factory("CrystalReportTemplateFactory");
            string pumps = AddCategory("Pumps");
            string file = AddFileTemplate(WriteReportFile("<Field name=\"STATUS\"/>"));
            IECReport report = m_server.GetReportById(AddReport(pumps, "PumpList", s_plant.QueryXml("NAME", "FLOW"), file));
            IECReportTemplate template = m_server.GetTemplateById(file);

            // The report file has the class's table but none of the selected fields.
            Assert.False(factory.IsReportValidForTemplate(report, template));
            File.WriteAllText(((IECCrystalReportTemplate)template).TemplateLocation, "<Report><Table name=\"VALVE\"><Field name=\"NAME\"/></Table></Report>");
            Assert.False(factory.IsReportValidForTemplate(report, template));
            File.WriteAllText(((IECCrystalReportTemplate)template).TemplateLocation, "<Report><Table name=\"PUMP\"><Field name=\"FLOW\"/></Table></Report>");
            Assert.True(factory.IsReportValidForTemplate(report, template));

            File.Delete(((IECCrystalReportTemplate)template).TemplateLocation);
            Assert.Throws<FileNotFoundException>(() => factory.IsReportValidForTemplate(report, template));
        }

        [Fact]
        public void DataSetHasTheReportFilesTablesFilledFromTheInstances()
        {
            ReportDocument document = new ReportDocument();
            document.Load(WriteReportFile("<Field name=\"NAME\"/><Field name=\"FLOW\"/>"));
            DataSet data = CrystalReportDataServices.Instance.GetAllAsDataSet(s_plant.Instances, document);
            DataTable table = data.Tables["PUMP"];
            Assert.Equal(new[] { "NAME", "FLOW", "ID", "instanceID" }, table.Columns.Cast<DataColumn>().Select(c => c.ColumnName));
            Assert.Equal(new[] { "P-101|120|P-101PUMP", "P-102|80|P-102PUMP" },
                table.Rows.Cast<DataRow>().Select(r => r["NAME"] + "|" + r["FLOW"] + "|" + r["ID"]));
        }
    }
}
