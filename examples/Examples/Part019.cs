using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using Bentley.Collections;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Examples
{
    /// <summary>
    /// 019 with 017 and 018: does the EC desktop host's part. A sample plug-in holds pumps in memory;
    /// the reports window opens on its connection (the extension config beside the reporting DLL
    /// names the grid and report-file template factories), then categories, templates and reports
    /// are added, edited, copied and pasted, deleted, and a report is run through each factory.
    /// </summary>
    public static class Part019
    {
        /// <summary>The host's sample plug-in: schema Plant (PUMP: NAME, FLOW, STATUS; VALVE: NAME, STATUS) with its instances in memory.</summary>
        public sealed class SamplePlant : PersistenceProvider
        {
            public const string PluginId = "Sample.Plant";
            public readonly ECSchema Schema = new ECSchema("Plant", 1, 0, "plant");
            public readonly List<IECInstance> Instances = new List<IECInstance>();

            public SamplePlant(params object[] pumps)
            {
                ECClass pump = new ECClass("PUMP");
                pump.DisplayLabel = "Pump";
                foreach (string name in new[] { "NAME", "FLOW", "STATUS" })
                    pump.Add(new ECProperty(name, Bentley.ECObjects.ECObjects.StringType));
                Schema.AddClass(pump);
                for (int i = 0; i + 2 < pumps.Length; i += 3)
                {
                    IECInstance instance = pump.CreateInstance();
                    instance.InstanceId = "P" + (i / 3 + 1);
                    instance["NAME"].StringValue = (string)pumps[i];
                    instance["FLOW"].StringValue = (string)pumps[i + 1];
                    instance["STATUS"].StringValue = (string)pumps[i + 2];
                    Instances.Add(instance);
                }
                ECClass valve = new ECClass("VALVE");
                valve.DisplayLabel = "Valve";
                foreach (string name in new[] { "NAME", "STATUS" })
                    valve.Add(new ECProperty(name, Bentley.ECObjects.ECObjects.StringType));
                Schema.AddClass(valve);
                foreach (string name in new[] { "V-201", "V-202" })
                {
                    IECInstance instance = valve.CreateInstance();
                    instance.InstanceId = name;
                    instance["NAME"].StringValue = name;
                    instance["STATUS"].StringValue = "open";
                    Instances.Add(instance);
                }
            }

            public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) { return new ECPluginIdentifier(PluginId, "Sample plant"); }
            public override string[] GetLocalSchemaNames(RepositoryConnection connection) { return new[] { Schema.FullName }; }
            public override IECSchema GetSchema(RepositoryConnection connection, string schemaFullName) { return schemaFullName == Schema.FullName ? Schema : null; }

            public override QueryResults ExecuteQuery(RepositoryConnection connection, ECQuery query, int pageSize, LoadModifiers loadModifiers, IExtendedParameters extendedParameters)
            {
                List<IECInstance> found = Instances.FindAll(i => query.SearchClasses.Any(s => i.ClassDefinition.Is(s.Class))
                    && EvaluationHelper.IsMatch(null, i, query.WhereClause));
                return new QueryResults(connection, found.Count, pageSize, new ForwardCursorDataSupplier<IECInstance>(found), query);
            }

            public override void CommitChangeSet(RepositoryConnection connection, ChangeSet changeSet, string comments, WriteModifiers writeModifiers, IList<ECOperation> preCommitSequence, IList<ECOperation> postCommitSequence, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters)
            {
                foreach (IECInstance instance in changeSet)
                {
                    Instances.RemoveAll(i => i.InstanceId == instance.InstanceId);
                    if (changeSet.GetState(instance) != ChangeSetElementState.Deleted)
                        Instances.Add(instance);
                }
            }

            public override void ExecuteOperations(RepositoryConnection connection, ECQuery query, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters) { }
            public override void ExecuteOperations(RepositoryConnection connection, PageableContainer<IECInstance> container, string comments, IList<ECOperation> operationSequence, LoadModifiers loadModifiers, WriteModifiers writeModifiers, BatchExecutionController<IECInstance> batchExecutionController, IExtendedParameters extendedParameters) { }

            /// <summary>The query of the pumps selecting the properties named, as a report stores it.</summary>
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

        public static int Run(string[] args)
        {
            string folder = args.Length > 0 ? args[0] : "/tmp/part019";
            int seconds = args.Length > 1 ? int.Parse(args[1]) : 5;
            Directory.CreateDirectory(folder);
            string reportFile = Path.Combine(folder, "Reports.xml");
            string reportDefinition = Path.Combine(folder, "Pumps.rpt");
            File.WriteAllText(reportDefinition, "<Report><Table name=\"PUMP\"><Field name=\"NAME\"/><Field name=\"FLOW\"/></Table></Report>");
            Configurations.ReportLocation = reportFile;

            SamplePlant plant = new SamplePlant("P-101", "120", "running", "P-102", "80", "stopped", "P-103", "95", "running");
            PersistenceServiceFactory.GetService().AddProvider(plant);
            RepositoryConnection data = new RepositoryConnection(new ECSession(),
                new RepositoryIdentifier(SamplePlant.PluginId, "memory://plant", "Plant", null, ""), null, "");

            Form window = ECReportUI.ECReportPresentationForm(data, false);
            window.Show();
            ECReportServer server = ECReportServer.Instance;
            Console.WriteLine("report file: " + reportFile);
            Console.WriteLine("template factories: " + string.Join(", ", server.TemplateFactories.Select(f => f.GetType().Name)));

            // A category under the root, the two templates, a report.
            IECReportCategory root = server.Categories.First(c => c.BaseCategory == null);
            string pumpsId = AddCategory(server, "Pumps", root);
            string archiveId = AddCategory(server, "Archive", root);
            IECReportTemplateFactory gridFactory = server.TemplateFactories.First(f => f.GetType().Name == "GridReportTemplateFactory");
            IECReportTemplateFactory fileFactory = server.TemplateFactories.First(f => f.GetType().Name == "CrystalReportTemplateFactory");
            IECReportTemplate gridTemplate = gridFactory.DefaultTemplate;
            server.AddTemplate(gridTemplate);
            IECInstance fileTemplateInstance = server.ReportSchema["CRYSTAL_REPORT_TEMPLATE"].CreateInstance();
            fileTemplateInstance["TEMPLATE_NAME"].StringValue = "Pumps report file";
            fileTemplateInstance["TEMPLATE_LOCATION"].StringValue = reportDefinition;
            IECReportTemplate fileTemplate = fileFactory.GetReportTemplateFromInstance(fileTemplateInstance);
            server.AddTemplate(fileTemplate);

            IECInstance reportInstance = server.ReportSchema["REPORT"].CreateInstance();
            reportInstance["NAME"].StringValue = "PumpList";
            reportInstance["DISPLAY_LABEL"].StringValue = "Pump list";
            reportInstance["ECQUERY_DEFINITION"].StringValue = plant.QueryXml("NAME", "FLOW");
            ECReport report = new ECReport(reportInstance);
            report.Category = server.GetCategoryById(pumpsId);
            report.SupportedTemplates.Add(server.GetTemplateById(gridTemplate.Instance.InstanceId));
            report.SupportedTemplates.Add(server.GetTemplateById(fileTemplate.Instance.InstanceId));
            report.DefaultTemplate = server.GetTemplateById(gridTemplate.Instance.InstanceId);
            server.AddReport(report);
            string reportId = reportInstance.InstanceId;

            // Edit the report (description).
            IECReport stored = server.GetReportById(reportId);
            stored.Instance["DESCRIPTION"].StringValue = "Pumps with their flow";
            server.UpdateReport(stored);

            // Copy the report from the tree and paste it into Archive, as the tool bar does.
            ECReportPresentationForm form = ECReportUI.CurrentECReportPresentationForm;
            form.Refresh();
            Select(form, "REPORT", reportId);
            AUICommandExecutor.GetInstance().ExecuteCommand(server.Connection, "Copy", null);
            Select(form, "REPORT_CATEGORY", archiveId);
            AUICommandExecutor.GetInstance().ExecuteCommand(server.Connection, "Paste", null);
            PrintTree(server, root, "");

            // Run the report through each of its templates' factories.
            stored = server.GetReportById(reportId);
            foreach (IECReportTemplate template in stored.SupportedTemplates)
            {
                Console.WriteLine("generate with " + template.Name + " (" + template.ReportTemplateFactoryName + ")");
                server.GenerateReport(stored, template, null);
            }
            int top = 0;
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
            {
                Console.WriteLine("window: " + open.GetType().Name + " \"" + open.Text + "\"");
                if (open != window)
                {
                    open.SetBounds(660, top, 600, 420);
                    top += 440;
                }
            }
            window.Location = new System.Drawing.Point(0, 0);

            DateTime end = DateTime.Now.AddSeconds(seconds);
            while (DateTime.Now < end)
            {
                Application.DoEvents();
                Thread.Sleep(50);
            }
            // Delete the pasted copy; the file keeps the rest.
            IECReportCategory archive = server.GetCategoryById(archiveId);
            foreach (IECReport copy in archive.Reports.ToList())
                server.DeleteReport(copy);
            Console.WriteLine("after deleting the copy: " + server.Reports.Count + " report(s); file " + new FileInfo(reportFile).Length + " bytes");
            foreach (Form open in Application.OpenForms.Cast<Form>().ToList())
                open.Close();
            return 0;
        }

        private static string AddCategory(ECReportServer server, string name, IECReportCategory baseCategory)
        {
            IECInstance instance = server.ReportSchema["REPORT_CATEGORY"].CreateInstance();
            instance["CATEGORY_NAME"].StringValue = name;
            instance["DISPLAY_LABEL"].StringValue = name;
            ECReportCategory category = new ECReportCategory(instance);
            category.BaseCategory = baseCategory;
            server.AddCategory(category);
            return instance.InstanceId;
        }

        private static void Select(ECReportPresentationForm form, string className, string instanceId)
        {
            NavNode node = NavigationServiceFactory.GetService().GetNodeFromKey(ECReportServer.Instance.ReportsConnection,
                new ECTypedKey("Bentley.EC.ReportingServices.UI.TypeSystem", className, instanceId));
            form.CurrentNavigationControl.SelectNode(ECReportServer.Instance.ReportsConnection, node);
        }

        private static void PrintTree(ECReportServer server, IECReportCategory category, string indent)
        {
            Console.WriteLine(indent + "[" + category.DisplayLabel + "]");
            foreach (IECReportCategory sub in category.Subcategories)
                PrintTree(server, sub, indent + "  ");
            foreach (IECReport report in category.Reports)
                Console.WriteLine(indent + "  " + report.DisplayLabel + " - " + report.Description + " (templates: "
                    + string.Join(", ", report.SupportedTemplates.Select(t => t.Name)) + "; default: "
                    + (report.DefaultTemplate == null ? "none" : report.DefaultTemplate.Name) + ")");
        }
    }
}
