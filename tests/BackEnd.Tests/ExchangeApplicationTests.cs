using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Plugin;
using Bentley.ECExchange;
using Bentley.ECExchange.Differencing;
using Bentley.ECExchangeApplication.Controls;
using Bentley.ECExchangeApplication.Controls.Differencing;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>An in-memory plug-in whose repositories show no schema (a target nothing can be exchanged into).</summary>
    public class SchemalessConnectionProvider : MemoryConnectionProvider
    {
        public const string ID = "Tests.Schemaless";
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) { return new ECPluginIdentifier(ID, "Schemaless"); }
        public override RepositoryIdentifier GetIdentifier(ECSession session, string location, IExtendedParameters p) { return new RepositoryIdentifier(ID, location, location, "", null); }
    }

    public class SchemalessPersistenceProvider : MemoryPersistenceProvider
    {
        public override ECPluginIdentifier GetECPluginIdentifier(ECSession session) { return new ECPluginIdentifier(SchemalessConnectionProvider.ID, "Schemaless"); }
        public override string[] GetLocalSchemaNames(RepositoryConnection connection) { return new string[0]; }
    }

    [Collection("WinForms")]
    public class ExchangeApplicationTests : IDisposable
    {
        readonly string _folder = Path.Combine(Path.GetTempPath(), "exchange" + Guid.NewGuid().ToString("N"));
        readonly ECSession _session = SessionManager.CreateSession();

        public ExchangeApplicationTests()
        {
            Directory.CreateDirectory(_folder);
            Environment.SetEnvironmentVariable("ECEXCHANGE_DEFINITIONS", Path.Combine(_folder, "definitions.xml"));
        }

        public void Dispose()
        {
            SessionManager.CloseSession(_session);
            Environment.SetEnvironmentVariable("ECEXCHANGE_DEFINITIONS", null);
            Directory.Delete(_folder, true);
        }

        static string Unique(string prefix) { return prefix + Guid.NewGuid().ToString("N"); }

        /// <summary>A definition from a sample repository to a new one, with one query over projects and boreholes.</summary>
        static Definition NewDefinition(string name, string source, string target, string targetPlugin = MemoryECPlugin.PluginID)
        {
            Definition definition = new Definition { Name = name };
            definition.Source = new RepositoryConnectionInfo { RepositoryIdentifier = new RepositoryIdentifier(MemoryECPlugin.PluginID, source, source, "", null), ConnectionInfo = new ConnectionInfo() };
            definition.Target = new CreatableRepositoryConnectionInfo { RepositoryIdentifier = new RepositoryIdentifier(targetPlugin, target, target, "", null), ConnectionInfo = new ConnectionInfo() };
            definition.Queries.Add(new Query("Boreholes", "", QueryHelper.CreateQuery(MemoryECPlugin.CreateSampleSchema(), false, "Project", "Borehole")));
            return definition;
        }

        /// <summary>A new definition saved through the main control, as its Save command does.</summary>
        Definition SavedDefinition(string name)
        {
            Definition definition = NewDefinition(name, Unique("sample"), Unique("target"));
            using (ExchangeMainControl control = new ExchangeMainControl(_session))
            {
                control.SelectedDefinition = definition;
                control.SaveDefinition();
            }
            return definition;
        }

        RepositoryConnection Open(string location, string plugin = MemoryECPlugin.PluginID)
        {
            return RepositoryConnectionServiceFactory.GetService().Open(_session, new RepositoryIdentifier(plugin, location, location, "", null), new ConnectionInfo(), null);
        }

        /// <summary>Answers the modal windows (dialogs, message boxes) that open while it lives, and records their texts.</summary>
        sealed class DialogAnswer : IDisposable
        {
            readonly Func<Form, DialogResult> _answer;
            public readonly List<string> Seen = new List<string>();

            public DialogAnswer(Func<Form, DialogResult> answer)
            {
                _answer = answer;
                Application.Idle += OnIdle;
            }

            void OnIdle(object sender, EventArgs e)
            {
                foreach (Form form in Application.OpenForms.Cast<Form>().ToList())
                {
                    if (!form.Modal || !form.Visible || form.Tag as string == "answered")
                        continue;
                    form.Tag = "answered";
                    Seen.Add(string.Join(" ", form.Controls.Cast<Control>().Select(c => c.Text).Where(t => !string.IsNullOrEmpty(t))));
                    form.DialogResult = _answer(form);
                }
            }

            public void Dispose() { Application.Idle -= OnIdle; }
        }

        [Fact]
        public void MainFormOpensWithMenusToolbarAndStatusBar()
        {
            using (MainForm form = new MainForm())
            {
                form.Show();
                MenuStrip menu = form.Controls.OfType<MenuStrip>().Single();
                Assert.Equal(new[] { "&Exchange", "&View", "&Tools", "&Help" }, menu.Items.Cast<ToolStripItem>().Select(i => i.Text));
                ToolStripMenuItem exchange = (ToolStripMenuItem)menu.Items[0];
                Assert.Contains("E&xecute", exchange.DropDownItems.Cast<ToolStripItem>().Select(i => i.Text));
                ToolStrip toolbar = form.Controls.OfType<ToolStrip>().Single(t => !(t is MenuStrip));
                Assert.Equal(8, toolbar.Items.Count);
                Assert.Single(form.Controls.OfType<StatusBar>());
                Assert.True(form.Controls.OfType<ExchangeMainControl>().Single().Visible);
                form.Close();
            }
        }

        [Fact]
        public void DefinitionIsSavedCopiedAndDeleted()
        {
            Definition definition = SavedDefinition("Nightly");
            Assert.True(DefinitionManager.Instance.Contains("Nightly"));
            Definition saved = DefinitionManager.Instance[definition.Id];
            Assert.Equal(definition.Source.RepositoryIdentifier.Location, saved.Source.RepositoryIdentifier.Location);
            Assert.Equal("Boreholes", saved.Queries.Single().Name);

            using (MainForm form = new MainForm())
            {
                form.Show(); // loads the saved definitions into the list
                ExchangeMainControl control = form.Controls.OfType<ExchangeMainControl>().Single();
                DefinitionListControl list = (DefinitionListControl)typeof(ExchangeMainControl).GetField("definitionList", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(control);
                list.SelectDefinition(definition.Id);
                Assert.Equal("Nightly", control.SelectedDefinition.Name);

                using (new DialogAnswer(f => DialogResult.OK))
                    control.CreateDefinitionCopy();
                Definition copy = DefinitionManager.Instance["Copy of '1'Nightly"];
                Assert.NotNull(copy);
                Assert.NotEqual(definition.Id, copy.Id);

                list.SelectDefinition(definition.Id);
                using (new DialogAnswer(f => DialogResult.Yes))
                    control.DeleteDefinition();
                Assert.False(DefinitionManager.Instance.Contains("Nightly"));
                Assert.True(DefinitionManager.Instance.Contains("Copy of '1'Nightly"));
                form.Close();
            }
        }

        [Fact]
        public void ClosingWithUnsavedChangesAsksFirst()
        {
            Definition definition = SavedDefinition("Unsaved");
            using (MainForm form = new MainForm())
            {
                form.Show();
                ExchangeMainControl control = form.Controls.OfType<ExchangeMainControl>().Single();
                ((DefinitionListControl)typeof(ExchangeMainControl).GetField("definitionList", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(control)).SelectDefinition(definition.Id);
                // The user changes an exchange option of the definition.
                CheckBox failOnError = GeoCoordinatesTests.Find<ExchangeOptionsControl>(control).Single().Controls.OfType<CheckBox>().First();
                failOnError.Checked = true;
                Assert.True(control.DefinitionModified);

                using (DialogAnswer answer = new DialogAnswer(f => DialogResult.Cancel))
                {
                    form.Close();
                    Assert.Single(answer.Seen);
                }
                Assert.False(form.IsDisposed);
                Assert.False(DefinitionManager.Instance["Unsaved"].Options.FailOnError);

                using (new DialogAnswer(f => DialogResult.Yes))
                    form.Close();
                Assert.True(DefinitionManager.Instance["Unsaved"].Options.FailOnError);
            }
        }

        [Fact]
        public void ValidationRejectsIncompleteAndUnsupportedDefinitions()
        {
            Assert.True(DefinitionValidationHelper.Validate(NewDefinition("Valid", Unique("sample"), Unique("target")), false));

            Definition noTarget = NewDefinition("NoTarget", Unique("sample"), Unique("target"));
            noTarget.Target = null;
            Assert.False(DefinitionValidationHelper.Validate(noTarget, false));

            Definition noQueries = NewDefinition("NoQueries", Unique("sample"), Unique("target"));
            noQueries.Queries.Remove("Boreholes");
            Assert.False(DefinitionValidationHelper.Validate(noQueries, false));

            Definition unknownPlugin = NewDefinition("Unknown", Unique("sample"), Unique("target"), "No.Such.Plugin");
            Assert.False(DefinitionValidationHelper.CheckExchangePossibility(unknownPlugin, false));
        }

        [Fact]
        public void ExchangeCopiesTheQueriedInstancesIntoTheTarget()
        {
            string target = Unique("target");
            Definition definition = NewDefinition("Copy", Unique("sample"), target);
            definition.Target.CreationInfo = new RepositoryCreationInfo { CreateOnExchange = true };
            using (ExchangeProgressDialog dialog = new ExchangeProgressDialog(new Engine(definition)))
            {
                dialog.Start();
                while (dialog.IsRunning)
                    System.Threading.Thread.Sleep(10);
                Assert.Null(dialog.Error);
                Assert.True(dialog.Result.IsSuccess);
                Assert.Equal(7, dialog.Result.Written); // a project, three boreholes and their three relationships
            }
            RepositoryConnection connection = Open(target);
            ECQuery boreholes = QueryHelper.CreateQuery(MemoryECPlugin.CreateSampleSchema(), false, "Borehole");
            List<IECInstance> copied = PersistenceServiceFactory.GetService().ExecuteQuery(connection, boreholes, -1).ElementsInAllPages.ToList();
            Assert.Equal(new[] { "BH-1", "BH-2", "BH-3" }, copied.Select(i => i["Name"].StringValue).OrderBy(n => n));
            Assert.All(copied, i => Assert.Single(i.GetRelationshipInstances()));
        }

        [Fact]
        public void AnalyzerFindsTheCommonSchemaAndRejectsAnIncompatiblePair()
        {
            using (RepositoryCompatibilityAnalyzerControl control = new RepositoryCompatibilityAnalyzerControl())
                Assert.True(control.Analyze(NewDefinition("Pair", Unique("sample"), Unique("target"))));

            ECPluginRegistry.Register(typeof(SchemalessConnectionProvider).AssemblyQualifiedName, typeof(SchemalessPersistenceProvider).AssemblyQualifiedName);
            using (RepositoryCompatibilityAnalyzerControl control = new RepositoryCompatibilityAnalyzerControl())
            using (DialogAnswer answer = new DialogAnswer(f => DialogResult.OK))
            {
                Assert.False(control.Analyze(NewDefinition("Incompatible", Unique("sample"), Unique("target"), SchemalessConnectionProvider.ID)));
                Assert.False(control.Enabled);
            }
        }

        [Fact]
        public void DifferencingFindsNewModifiedAndDeletedAndCommitsTheChosenOnes()
        {
            Definition definition = NewDefinition("Diff", Unique("sample"), Unique("target"));
            new Engine(definition).Execute();
            RepositoryConnection source = Open(definition.Source.RepositoryIdentifier.Location);
            RepositoryConnection target = Open(definition.Target.RepositoryIdentifier.Location);
            // The target drifts: BH-1 changes, BH-2 goes, an extra borehole appears.
            IECInstance bh1 = MemoryECPlugin.Of(target).Instances.Values.Single(i => i.InstanceId == "BH1");
            bh1["Depth"].DoubleValue = 99;
            IECInstance extra = MemoryECPlugin.Of(target).FindSchema("Exchange")["Borehole"].CreateInstance();
            extra.InstanceId = "BH9";
            MemoryECPlugin.Of(target).Put(extra);
            Bentley.ECSystem.Operations.BatchExecutionController<IECInstance> none = null;
            PersistenceServiceFactory.GetService().ExecuteOperations(target,
                new PageableContainer<IECInstance>(target, 1, -1, new[] { MemoryECPlugin.Of(target).Instances.Values.Single(i => i.InstanceId == "BH2") }),
                "", new List<Bentley.ECSystem.Operations.ECOperation> { new Bentley.ECSystem.Operations.DeleteOperation() }, 0, WriteModifiers.None, none, null);

            using (DiffManager manager = new DiffManager())
            {
                manager.SetConnections(source, target);
                manager.DataSource = new DataSource.ExchangeDefinition(definition);
                manager.DataSource.RenewSource();
                manager.DataSource.RenewTarget();
                Func<string, DiffStatus> status = id => manager.Comparer.GetStatus(manager.Comparer.GetAllInstanceKeys().Single(k => k.InstanceId == id));
                Assert.Equal(DiffStatus.Modified, status("BH1"));
                Assert.Equal(DiffStatus.New, status("BH2"));
                Assert.Equal(DiffStatus.Deleted, status("BH9"));
                Assert.Equal(DiffStatus.Equal, status("BH3"));
                Assert.True(manager.PolicyProvider.IsCommitable(manager.Comparer.GetAllInstanceKeys().Single(k => k.InstanceId == "BH1")));

                List<ECKey> chosen = manager.Comparer.GetAllInstanceKeys().Where(k => k.InstanceId == "BH1" || k.InstanceId == "BH9").ToList();
                List<string> committed = new List<string>();
                manager.CommitSequences(new CommitAssistant(manager.Comparer).GetCommitSequences(chosen), "", args => committed.Add(args.Operation + " " + args.Instance.InstanceId + args.Error));
                Assert.Equal(new[] { "Insert or update BH1", "Delete BH9" }, committed);
            }
            Assert.Equal(10.0, MemoryECPlugin.Of(target).Instances.Values.Single(i => i.InstanceId == "BH1")["Depth"].DoubleValue);
            Assert.DoesNotContain(MemoryECPlugin.Of(target).Instances.Values, i => i.InstanceId == "BH9" || i.InstanceId == "BH2");
        }

        [Fact]
        public void DifferencingNamesAnItemThatIsOnlyInTheSource()
        {
            Definition definition = NewDefinition("Names", Unique("sample"), Unique("empty"));
            // Boreholes alone: each one's relationship reaches a project that the query does not select.
            definition.Queries.Remove("Boreholes");
            definition.Queries.Add(new Query("Boreholes", "", QueryHelper.CreateQuery(MemoryECPlugin.CreateSampleSchema(), false, "Borehole")));
            using (DiffManager manager = new DiffManager())
            {
                manager.SetConnections(Open(definition.Source.RepositoryIdentifier.Location), Open(definition.Target.RepositoryIdentifier.Location));
                manager.DataSource = new DataSource.ExchangeDefinition(definition);
                manager.DataSource.RenewSource();
                manager.DataSource.RenewTarget();
                Assert.Equal("BH-1", manager.NamingProvider.GetName(manager.Comparer.GetAllInstanceKeys().Single(k => k.InstanceId == "BH1")));
                Assert.Equal("Harbour extension-BH-1", manager.NamingProvider.GetName(manager.Comparer.GetAllRelationshipKeys().OrderBy(k => k.ToString()).First()));
            }
        }

        /// <summary>A diff tree that is one chain of nodes, five levels deep.</summary>
        class ChainTreeBuilder : DiffTreeBuilder
        {
            protected override void DoPopulateChildNodes(DiffNode node)
            {
                DiffNode child = new DiffNode { Tag = node == null ? 0 : (int)node.Tag + 1 };
                child.HasChildren = (int)child.Tag < 5;
                (node == null ? RootNodes : node.Nodes).Add(child);
            }

            protected override void SetNodeImage(DiffNode dn) { }
        }

        [Fact]
        public void PopulatingOneExtraLevelStopsBelowTheChildren()
        {
            ChainTreeBuilder builder = new ChainTreeBuilder();
            DiffNode root = builder.RootNodes[0];
            builder.PopulateChildNodes(root, 1);
            Assert.Single(root.Nodes[0].Nodes);
            Assert.Empty(root.Nodes[0].Nodes[0].Nodes);
        }

        [Fact]
        public void ChildQueryFollowsAnEntryPointOfItsParent()
        {
            RepositoryConnection connection = Open(Unique("sample"));
            QueryCollection queries = new QueryCollection();
            Query projects = new Query("Projects", "", QueryHelper.CreateQuery(MemoryECPlugin.CreateSampleSchema(), false, "Project"));
            queries.Add(projects);
            IExtendedParameters context = ExtendedParameters.Create();
            QueryDeserializationSchemaContext.SetIn(context, PersistenceServiceFactory.GetService().GetSchemaContext(connection));

            List<RelatedInstanceSelectCriteria> entryPoints = projects.FindChildQueryEntryPoints(context);
            RelatedInstanceSelectCriteria toBoreholes = entryPoints.Single(e => e.RelatedClassSpecifier.RelatedClass.Name == "Borehole");
            ECQuery childQuery = QueryUtility.GreateSimpleChildQuery(connection, toBoreholes);
            Assert.Equal("Borehole", childQuery.SearchClasses.Single().Class.Name);

            Query child = new Query("Boreholes", "", childQuery);
            queries.Add(child);
            child.AddRelationship(projects.Name, toBoreholes);
            Assert.Same(toBoreholes, QueryUtility.FindUsedEntryPoins(entryPoints, projects.GetChildQueries()).Single());
            projects.Name = "Sites";
            Assert.Equal("Sites", child.RelatedToQuery);
            Assert.Single(queries.GetRootQueries());
        }

        [Fact]
        public void RepositoriesOfRegisteredPluginsAreOfferedAndCreatable()
        {
            Assert.Contains(MemoryECPlugin.PluginID, ConfigurationManager.GetAllowedSourceIDs(null));
            Assert.Contains(MemoryECPlugin.PluginID, ConfigurationManager.GetAllowedTargetIDs(null));
            Assert.True(Bentley.ECExchangeApplication.Controls.Utility.SupportsCreation(MemoryECPlugin.PluginID));
            Assert.False(Bentley.ECExchangeApplication.Controls.Utility.SupportsCreation("No.Such.Plugin"));
            Assert.Equal("In-memory repository", Bentley.ECExchangeApplication.Controls.Utility.GetECPluginLabel(NewDefinition("L", "a", "b").Source));
            Assert.False(ConfigurationManager.IsExchangeSupported(NewDefinition("U", "a", "b", "No.Such.Plugin")));
        }
    }
}
