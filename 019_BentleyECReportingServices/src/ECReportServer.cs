using System;
using System.Reflection;
using System.Collections.Generic;
using System.Xml;
using System.IO;
using System.Windows.Forms;

using Bentley.Exceptions;

using Bentley.Platform;

using Bentley.Collections;
using Bentley.Logging;
using Bentley.EC.Plugin;

using Bentley.ECObjects;
using Bentley.ECObjects.XML;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;

using Bentley.ECSystem;
using Bentley.ECSystem.Logging;
using Bentley.ECSystem.Operations;
using Bentley.ECSystem.Query;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Extensibility;

using Bentley.UI;
using Bentley.UI.Controls.WinForms;

using Bentley.EC.Persistence;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Controls;
using Bentley.EC.AbstractUI;

using Bentley.ECObjects.UI;
using Bentley.EC.ReportingServices.UI;

namespace Bentley.EC.ReportingServices
    {
    /// <summary>
    /// This class acts as the main interface to the ECReport system.
    /// BaseGFCController will call into this class to handle report functionality.
    /// 
    /// Main responsibilities include:
    ///  - Loading the report instance file. If the file doesn't exist it will be created.
    ///  - Constructing an object model from the above instance file.
    ///  - Serializing any changes to the object model back to the instance file.
    ///  - Building UI elements from the object model.
    /// </summary>
    public class ECReportServer : IECReportServer
        {
        // Connection key used for InternalParams
        internal const string CONNECTION_KEY = "RepositoryConnection";
        internal const string START_XML_ELEMENT = "ECInstanceXML";
        /// <summary>
        /// An event that gets fired by the "New Tag Process" control with the name of the category to
        /// create
        /// </summary>
        /// <param name="sender">The object that fired the event.</param>
        /// <param name="e">information about the event.</param>
        public delegate void AddNewTagEventHandler(object sender, EventArgs e);
        public event AddNewTagEventHandler AddNewTagClicked;

        #region Add New Tag
        public void OnAddNewTag()
            {
            // Notify all interested parties that the event is firing...
            if (this.AddNewTagClicked != null)
                this.AddNewTagClicked(this, new EventArgs());
            }
        #endregion

        #region Private members

        //Cached report instances list.
        private IList<IECInstance> m_reportInstances;
        /// <summary>
        /// Path to current report instance file.
        /// </summary>
        private string m_reportInstanceFile = "";
        //Cached reports list.
        private IList<IECReport> m_reports;

        //Cached templates list.
        private IList<IECReportTemplate> m_templates;

        //Cached categories list
        private IList<IECReportCategory> m_categories;

        //The schema locator
        private IECSchemaLocater m_schemaLocator;

        //The report schema
        private IECSchema m_schema;

        // The list of all currently registered report factory extensions
        private IList<IECReportTemplateFactory> m_reportTemplateFactories;

        // Connection to the local ECReportserver DGN
        private RepositoryConnection m_connection;

        // Connection to report and query definitions
        private RepositoryConnection m_reportsConnection;

        // The ecSession instance
        private ECSession m_ecSession;
        // The persistence service instance
        private PersistenceService m_persistenceService;

        // The persistence provider instance
        private PersistenceProvider m_ecReportPersistenceProvider;

        //A static reference to the Report Server.
        private static ECReportServer m_instance;
        //Set to true after attempt to initialize is made.
        private static bool m_initialized = false;

        // Set to true if report export operations should not be performed
        private bool m_disableExport = false;
        #endregion

        #region Docking
        // Control into which report forms will be docked...
        private Control m_dockingParent;
        public Control DockingParent
            {
            get
                {
                return m_dockingParent;
                }
            set
                {
                m_dockingParent = value;
                }
            }
        private bool m_tabView = false;
        public bool EnableTabView
            {
            get
                {
                return m_tabView;
                }
            set
                {
                m_tabView = value;
                }
            }
        #endregion

        #region Logging
        private static ILogger s_logInstance = LoggerManager.CreateLogger(typeof(ECReportServer).Name);
        #endregion

        /// <summary>
        /// Constructor for the report server.
        /// </summary>
        /// <param name="connection">Connection to the repository to use the report server against...
        /// </param>
        public ECReportServer(RepositoryConnection connection)
            {
            if (null == connection)
                throw ThrowingPolicy.Apply(new ArgumentNullException("connection"));

            m_connection = connection;

            // check if SchemaLocator and REPORT_CATEGORY has been initialized - this only needs
            // to be done once
            if (!m_initialized)
                {
                // The extended types, navigation, image, view and content providers and command
                // extensions are registered only while m_initialized is false; CloseReportServer
                // clears the flag, so the next server registers them again, and the provider
                // checks below keep that from adding duplicates.
                RegisterExtendedTypes();
                }

            // Either reinitialize or create brand new, doesn't matter what was there before.
            initializeReportServer();
            // Save a static reference to the class
            m_instance = this;
            }

        /// <summary>
        /// Closes the report server.
        /// </summary>
        public static void CloseReportServer()
            {
            // Mark server as "uninitialized"
            m_initialized = false;
            // After this Instance returns null until a new ECReportServer is constructed and
            // initialized.
            m_instance = null;
            }

        /// <summary>
        /// Saves the current report instance file, and reinitializes the report server.
        /// </summary>
        public void SaveAndRefreshReportServer()
            {
            // write out the reports file
            serializeReportXML(GetECReportInstanceFileLocation());
            // Re-initialized the reportserver...
            this.initializeReportServer();
            }

        #region Docking

        /// <summary>
        /// Docks a specific report form (typically a report preview or ...) to the predefined
        /// report docking parent
        /// </summary>
        /// <param name="formToDock">Form to dock...</param>
        public void DockReportForm(Form formToDock)
            {
            // Make sure the parent knows about this before we try to do anything like dock...
            if (null != this.DockingParent)
                {
                // A form must stop being top-level before it can be added to another control; the
                // remaining settings strip the window frame so it fills the parent.
                formToDock.TopLevel = false;
                formToDock.ControlBox = false;
                formToDock.Dock = DockStyle.Fill;
                formToDock.FormBorderStyle = FormBorderStyle.None;
                formToDock.ShowInTaskbar = false;
                formToDock.SizeGripStyle = SizeGripStyle.Hide;
                // Add the form to the docking parent...
                this.DockingParent.Controls.Add(formToDock);
                // And visible it if needed...
                if (this.DockingParent.Visible)
                    formToDock.Show();
                }
            }
        #endregion

        #region Report generation
        /// <summary>
        /// Generates the specified report using the specified template.
        /// </summary>
        /// <param name="report">Report configuration to use to generate the report.</param>
        /// <param name="reportTemplate">Template to apply to grid data to gernerate the report.
        /// </param>
        public void GenerateReport(IECReport report, IECReportTemplate reportTemplate,
            IExtendedParameters extendedParameters)
            {
            if (null == m_connection)
                {
                throw ThrowingPolicy.Apply(new ArgumentException(
                    LocalizedStrings.NoValidRepositoryConnectionSpecified));
                }

            if (null == extendedParameters)
                {
                extendedParameters = ExtendedParameters.Create();
                }

            // A connection the caller already put under this key is kept; only a missing one is
            // supplied.
            if (!extendedParameters.ContainsKey(CONNECTION_KEY))
                {
                extendedParameters.Add(CONNECTION_KEY, m_connection);
                }
            // Looked up before the try block, so an unknown factory propagates to the caller
            // instead of showing the error box below.
            IECReportTemplateFactory factory = GetTemplateFactoryForTemplate(reportTemplate);
            try
                {
                // Both connections are passed on: m_connection for the data being reported and
                // m_reportsConnection for the report and query definitions.
                factory.GenerateReport(m_connection, m_reportsConnection, report, reportTemplate, extendedParameters);
                }
            catch (FileNotFoundException e)
                {
                // A missing plug-in assembly gets its own message naming the file; all other
                // failures show a generic error. Neither is rethrown.
                HandlingPolicy.Apply(e);
                string message = LocalizedStrings.CannotLoadExtension + "\n\n" + e.Message;
                RightToLeftAwareMessageBox.Show(message, LocalizedStrings.CannotLoadExtensionCaption,
                    MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                }
            catch (Exception e)
                {
                HandlingPolicy.Apply(e);
                RightToLeftAwareMessageBox.Show(
                    LocalizedStrings.ErrorGeneratingReport,
                    LocalizedStrings.ErrorGeneratingReportCaption,
                    MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                }
            }

        public QueryResults GetQueryResults(IECReport report, IExtendedParameters extendedParameters)
            {
            // filter out non-GFC data
            IExtendedParameters queryExtendedParameters = extendedParameters;
            // The default filter limits the query to the main connection's plug-in. A
            // caller-supplied parameter set is used as it is, with no filter added.
            if (null == extendedParameters)
                {
                ProviderFilter filter = new ProviderFilter(true,
                    new string[] { this.m_connection.RepositoryIdentifier.ECPluginID });
                queryExtendedParameters = ExtendedParameters.Create();
                queryExtendedParameters.Add("Bentley.ECSystem.ProviderFilter", filter);
                }

            // The query is run with a page size of 100.
            return m_persistenceService.ExecuteQuery(m_connection, report.Query, 100,
                queryExtendedParameters);
            }
        #endregion

        #region CRUD operations
        #region Reports

        /// <summary>
        /// Adds a report to the report service (internal state, not persisted).
        /// </summary>
        /// <param name="report">Report to add.</param>
        public void AddReport(IECReport report)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // A new id is assigned on every add, so adding the same report object twice stores
                // two separate reports.
                report.Instance.InstanceId = Guid.NewGuid().ToString();
                changeSet.Add(report.Instance, ChangeSetElementState.Create);

                // create the relationship objects if necessary
                // add the report to the category
                if (null != report.Category)
                    {
                    // Every relationship is queued in the same change set as the report and
                    // committed in a single call.
                    IECRelationshipInstance relationship =
                        this.m_schema["CATEGORY_HAS_REPORT"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Category.Instance;
                    relationship.Target = report.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }
                // add templates to the report
                foreach (IECReportTemplate supportedReportTemplate in report.SupportedTemplates)
                    {
                    IECRelationshipInstance relationship =
                        this.m_schema["REPORT_HAS_TEMPLATE"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Instance;
                    relationship.Target = supportedReportTemplate.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }
                // add default template to the report
                if (null != report.DefaultTemplate)
                    {
                    IECRelationshipInstance relationship =
                        this.m_schema["REPORT_HAS_DEFAULT_TEMPLATE"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Instance;
                    relationship.Target = report.DefaultTemplate.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Adding Report", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Updates a report in the report service (internal state, not persisted).
        /// </summary>
        /// <param name="report">Report to update.</param>
        public void UpdateReport(IECReport report)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // add the report
                changeSet.Add(report.Instance, ChangeSetElementState.Modified);

                // delete any existing relationship objects that exist
                ECQuery relationshipQuery = new ECQuery();
                // Perform a search over each class of relationship so that we can delete all that pertain to
                // this report instance

                // search over all the relationship instances to find the ones relating to this report
                relationshipQuery.AddSearchClass(m_schema["REPORT_HAS_TEMPLATE"]);
                // The query returns every relationship of these classes, and the loop below keeps
                // only the ones that involve this report.
                relationshipQuery.AddSearchClass(m_schema["CATEGORY_HAS_REPORT"]);
                relationshipQuery.AddSearchClass(m_schema["REPORT_HAS_DEFAULT_TEMPLATE"]);
                using (QueryResults queryResults = m_ecReportPersistenceProvider.ExecuteQuery(this.Connection,
                    relationshipQuery, 10, LoadModifiers.None, null))
                    {
                    foreach (IECInstance instance in queryResults.ElementsInAllPages)
                        {
                        IECRelationshipInstance relationship = instance as IECRelationshipInstance;

                        if (null != relationship)
                            {
                            // Templates use "source" so that there is a list of supported templates
                            // with a default template under the name
                            // BUT categories use "target" because there is only ever one source category
                            if (relationship.ClassDefinition.Name == "REPORT_HAS_TEMPLATE" ||
                                relationship.ClassDefinition.Name == "REPORT_HAS_DEFAULT_TEMPLATE")
                                {
                                // If it is a report template, use the report source here because we
                                // are updating this one
                                if (relationship.Source.InstanceId == report.Instance.InstanceId)
                                    {
                                    // Template links belong to the report through their source
                                    // end, so they are matched on Source.
                                    changeSet.Add(instance, ChangeSetElementState.Deleted);
                                    }
                                }
                            else
                                {
                                // using the category as src so use target because we are updating one
                                if (relationship.Target.InstanceId == report.Instance.InstanceId)
                                    {
                                    // CATEGORY_HAS_REPORT links point at the report through their
                                    // target end, so they are matched on Target.
                                    changeSet.Add(instance, ChangeSetElementState.Deleted);
                                    }
                                }
                            }
                        }
                    }

                // create the relationship objects if necessary
                // add the report to the category
                if (null != report.Category)
                    {
                    // All links are dropped and recreated with new ids, so after an update they
                    // reflect exactly the report's current Category, SupportedTemplates and
                    // DefaultTemplate.
                    IECRelationshipInstance relationship =
                        this.m_schema["CATEGORY_HAS_REPORT"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Category.Instance;
                    relationship.Target = report.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }
                // add templates to the report
                foreach (IECReportTemplate supportedReportTemplate in report.SupportedTemplates)
                    {
                    IECRelationshipInstance relationship =
                        this.m_schema["REPORT_HAS_TEMPLATE"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Instance;
                    relationship.Target = supportedReportTemplate.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }
                // add default template to the report
                if (null != report.DefaultTemplate)
                    {
                    IECRelationshipInstance relationship =
                        this.m_schema["REPORT_HAS_DEFAULT_TEMPLATE"].CreateInstance() as
                        IECRelationshipInstance;
                    relationship.InstanceId = Guid.NewGuid().ToString();
                    relationship.Source = report.Instance;
                    relationship.Target = report.DefaultTemplate.Instance;
                    changeSet.Add(relationship, ChangeSetElementState.Create);
                    }

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Adding Report", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Deletes a report from the report service (internal state, not persisted).
        /// </summary>
        /// <param name="report">Report to delete.</param>
        public void DeleteReport(IECReport report)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // delete any existing relationship objects that exist
                ECQuery relationshipQuery = new ECQuery();
                // Perform a search over each class of relationship so that we can delete all that pertain to
                // this report instance

                // search over all the relationship instances to find the ones relating to this report
                relationshipQuery.AddSearchClass(m_schema["CATEGORY_HAS_REPORT"]);
                relationshipQuery.AddSearchClass(m_schema["REPORT_HAS_TEMPLATE"]);
                relationshipQuery.AddSearchClass(m_schema["REPORT_HAS_DEFAULT_TEMPLATE"]);
                using (QueryResults queryResults = m_ecReportPersistenceProvider.ExecuteQuery(this.Connection,
                    relationshipQuery, 10, LoadModifiers.None, null))
                    {
                    foreach (IECInstance instance in queryResults.ElementsInAllPages)
                        {
                        IECRelationshipInstance relationship = instance as IECRelationshipInstance;

                        if (null != relationship)
                            {
                            // A link is removed whether the report is at its source or target end,
                            // so no relationship is left pointing at a deleted report.
                            if (relationship.Source.InstanceId == report.Instance.InstanceId ||
                                relationship.Target.InstanceId == report.Instance.InstanceId)
                                {
                                changeSet.Add(instance, ChangeSetElementState.Deleted);
                                }
                            }
                        }

                    // delete report itself now...
                    changeSet.Add(report.Instance, ChangeSetElementState.Deleted);
                    }



                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Deleting Report", WriteModifiers.None, null, null, null, null);
                }
            }
        #endregion

        #region Categories

        /// <summary>
        /// Adds a category to the report service (internal state, not persisted).
        /// </summary>
        /// <param name="category">Category to add.</param>
        public void AddCategory(IECReportCategory category)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // A new id is assigned on every add, and the base link is stored as a
                // BASE_CATEGORY_ID property rather than as a relationship instance.
                category.Instance.InstanceId = Guid.NewGuid().ToString();
                if (null != category.BaseCategory)
                    category.Instance["BASE_CATEGORY_ID"].StringValue = category.BaseCategory.Instance.InstanceId;
                changeSet.Add(category.Instance, ChangeSetElementState.Create);

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Adding Category", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Updates a category in the report service (internal state, not persisted).
        /// </summary>
        /// <param name="category">Category to update.</param>
        public void UpdateCategory(IECReportCategory category)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // add the report
                changeSet.Add(category.Instance, ChangeSetElementState.Modified);

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Updating Category", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Deletes a category from the report service (internal state, not persisted).
        /// </summary>
        /// <param name="category">Category to delete.</param>
        public void DeleteCategory(IECReportCategory category)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // delete the category
                changeSet.Add(category.Instance, ChangeSetElementState.Deleted);

                // find all category->report relationships using this category
                // and delete those, along with any reports
                ECQuery relationshipQuery = new ECQuery();
                relationshipQuery.AddSearchClass(m_schema["CATEGORY_HAS_REPORT"]);
                using (QueryResults queryResults = m_ecReportPersistenceProvider.ExecuteQuery(
                    this.Connection, relationshipQuery, 1000, LoadModifiers.None, null))
                    {
                    foreach (IECInstance instance in queryResults.ElementsInAllPages)
                        {
                        IECRelationshipInstance relationship =
                            instance as IECRelationshipInstance;
                        if (null != relationship)
                            {
                            if (relationship.Source.InstanceId ==
                                category.Instance.InstanceId)
                                {
                                // Each report in the category is deleted with its own commit,
                                // before this category's change set is committed.
                                this.DeleteReport(new ECReport(relationship.Target));
                                }
                            }
                        }
                    }
                // delete child categories
                // NOTE: This needs to be done after the above-code block so that we do not screw up
                // the query of reports!
                // Query all ECReportCategory classes but only process the ones referring to this
                // category instance.
                relationshipQuery = new ECQuery();
                relationshipQuery.AddSearchClass(this.m_schema["REPORT_CATEGORY"]);
                using (QueryResults queryResults = m_ecReportPersistenceProvider.ExecuteQuery(this.Connection,
                    relationshipQuery, 1000, LoadModifiers.None, null))
                    {
                    foreach (IECInstance instance in queryResults.ElementsInAllPages)
                        {
                        // Categories with no BASE_CATEGORY_ID value are skipped.
                        if ((null != instance["BASE_CATEGORY_ID"]) &&
                            (instance["BASE_CATEGORY_ID"].StringValue == category.Instance.InstanceId))
                            {
                            this.DeleteCategory(new ECReportCategory(instance));
                            }
                        }
                    }

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Deleting Category", WriteModifiers.None, null, null, null, null);
                }
            }
        #endregion

        #region Templates

        /// <summary>
        /// Adds a report template to the report service (internal state, not persisted).
        /// </summary>
        /// <param name="reportTemplate">Report template to add.</param>
        public void AddTemplate(IECReportTemplate reportTemplate)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // A new id is assigned on every add, so one template object added twice becomes
                // two stored templates.
                reportTemplate.Instance.InstanceId = Guid.NewGuid().ToString();
                changeSet.Add(reportTemplate.Instance, ChangeSetElementState.Create);

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Adding Template", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Updates a report template in the report service (internal state, not persisted).
        /// </summary>
        /// <param name="reportTemplate">Report template to update.</param>
        public void UpdateTemplate(IECReportTemplate reportTemplate)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // add the report
                changeSet.Add(reportTemplate.Instance, ChangeSetElementState.Modified);

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Updating Template", WriteModifiers.None, null, null, null, null);
                }
            }

        /// <summary>
        /// Deletes a report template from the report service (internal state, not persisted).
        /// Does not delete reports that use this template.
        /// </summary>
        /// <param name="reportTemplate">Report template to delete.</param>
        public void DeleteTemplate(IECReportTemplate reportTemplate)
            {
            // create the change set object to save to
            using (ChangeSet changeSet = new ChangeSet())
                {
                // delete any existing relationship objects that exist
                ECQuery relationshipQuery = new ECQuery();
                // delete where the target is this report template
                // search over all the relationship instances to find the ones relating to this report
                relationshipQuery.AddSearchClass(m_schema["REPORT_HAS_TEMPLATE"]);
                using (QueryResults queryResults = m_ecReportPersistenceProvider.ExecuteQuery(this.Connection,
                    relationshipQuery, 1000, LoadModifiers.None, null))
                    {
                    foreach (IECInstance instance in queryResults.ElementsInAllPages)
                        {
                        IECRelationshipInstance relationship = instance as IECRelationshipInstance;

                        // Only REPORT_HAS_TEMPLATE links are removed. A
                        // REPORT_HAS_DEFAULT_TEMPLATE link to this template is left in place, and
                        // reports that used it stay.
                        if ((null != relationship) && (relationship.Target.InstanceId == reportTemplate.Instance.InstanceId))
                            {
                            changeSet.Add(instance, ChangeSetElementState.Deleted);
                            }
                        }
                    }

                // delete report template itself now...
                changeSet.Add(reportTemplate.Instance, ChangeSetElementState.Deleted);

                // commit the change set to the report datasource
                this.m_ecReportPersistenceProvider.CommitChangeSet(this.m_connection, changeSet,
                    "Deleting Template", WriteModifiers.None, null, null, null, null);
                }
            }
        #endregion
        #endregion
        #region extensions handling (Custom Report Templates)

        private static IList<IECReportTemplateFactory> getECReportTemplateFactoryExtensions()
            {
            // Get the registered template factories from the libdef...
            IList<IECReportTemplateFactory> factoryList = new List<IECReportTemplateFactory>();
            // Configuration values are reloaded before the report definitions are read, so each
            // initialization sees the current configuration.
            Configurations.SetConfigurationValues();
            foreach (KeyValuePair<string, IReportDefinition> entry in Configurations.ReportDefinitions)
                {
                IECReportTemplateFactory factory = createTemplateFactoryFromReportDefinition(entry.Value);
                if (null != factory)
                    {
                    factoryList.Add(factory);
                    }
                }
            return factoryList;
            }

        /// <summary>
        /// Returns null when the assembly file is missing or contains no type whose full name
        /// matches TemplateFactoryClass. A matching type that is not an IECReportTemplateFactory
        /// also gives null through the cast.
        /// </summary>
        private static IECReportTemplateFactory createTemplateFactoryFromReportDefinition(IReportDefinition
            reportDefinition)
            {
            // Guard against false positives if the configuration is installed on a system but the
            // corresponding assembly was not...
            if (!File.Exists(reportDefinition.AssemblyPath))
                return null;

            // LoadFrom on a path already loaded in this domain returns that assembly. GetTypes
            // throws if any type in it cannot be loaded.
            Assembly reportAssembly = Assembly.LoadFrom(reportDefinition.AssemblyPath);
            Type[] types = reportAssembly.GetTypes();
            for (int i = 0; i < types.Length; i++)
                {
                Type type = types[i];
                // The fully qualified name "includes the namespace" (no, really) evidently - so
                // that's what we're comparing against here now.
                // (See http://msdn.microsoft.com/en-us/library/system.type.fullname.aspx)
                if (type.FullName == reportDefinition.TemplateFactoryClass)
                    {
                    // Needs a public parameterless constructor on the factory class.
                    object instance = Activator.CreateInstance(type, null);

                    return instance as IECReportTemplateFactory;
                    } // if (type.FullName == reportDefinition.TemplateFactoryClass)
                } // for each Type type

            return null;
            }

        #endregion

        #region Private methods
        // Initializes the reportserver.  If anything goes wrong we want to TearDown
        // the server again and mark it as uninitialized.
        private void initializeReportServer()
            {
            // Mark initialized to false until we succeed.  All of the data members of the class
            // are guaranteed to be monotonically accurate, IOW whatever value they have is correct
            // for the reportserver.  Initialized is the way we check if the ReportServer is ready
            // to handle commands or if we must throw ECReportFailures.InitNecessary exceptions.
            m_initialized = false;

            // store the ECSession instance for future calls
            this.m_ecSession = this.Connection.Session;
            // try to load the persistence service instance
            this.m_persistenceService = PersistenceServiceFactory.GetService();

            // First get a list of all the factories that are registered, before actually checking the
            // schema - as a user might have a report on the file but not the factory and they wouldn't
            // need the ECReports.dgn if mandated 'all or nothing' from the report factories!
            m_reportTemplateFactories = getECReportTemplateFactoryExtensions();

            // If there are no mutually exclusive report template factory extensions, we have nothing
            // to do here
            if (m_reportTemplateFactories == null || m_reportTemplateFactories.Count == 0)
                {
                // With no usable factory there is no template class to build, so initialization
                // stops here and m_initialized stays false.
                throw ThrowingPolicy.Apply(new EnvironmentalException(
                    LocalizedStrings.ErrorFindingRegisteredTemplateFactories));
                }
            // The locator is built from the factories just loaded, so the schema it finds depends
            // on which template factories are installed.
            m_schemaLocator = new ECReportSchemaFileLocater(m_reportTemplateFactories);

            // Make sure that the Schema Locater is added to the ECSchema static list if it hasn't already
            if (ECObjects.ECObjects.FindSchemaLocater(m_schemaLocator.GetType()).Count == 0)
                {
                ECObjects.ECObjects.AddSchemaLocater(m_schemaLocator);
                }

            // Register the schema locater with the ECObjects system so that we can reference
            // these schemas by a known name.
            m_schema = this.m_schemaLocator.LocateSchema("ECREPORT", 1, 0,
                SchemaMatchType.LatestReadCompatible, null, null);

            // Make sure the ECReportPersistenceProvider is made available
            // NOTE: This part is IMPORTANT - as most of the report and category code
            // as well as how the updates are committed depend upon intricasies in this
            // provider and not much GFC code ever uses this
            if (m_ecReportPersistenceProvider == null)
                {
                // The provider is created and registered only once per server; reinitializing
                // keeps the same provider and the same m_schema it was built with.
                m_ecReportPersistenceProvider = new ECReportPersistenceProvider(m_schema);

                // check to see if the provider has already been registered... :
                if (!m_persistenceService.IsProviderRegistered(
                    m_ecReportPersistenceProvider.GetECPluginIdentifier(m_ecSession).ECPluginID))
                    m_persistenceService.AddProvider(m_ecReportPersistenceProvider); // if not
                }

            // The reports connection is opened once and reused by every later reinitialization of
            // this server.
            if (null == this.m_reportsConnection)
                {
                /* Connection could also be created by Bentley.EC.ConnectionManagementService
                   But when this ECReport session isn't used within the context of a App we cannot
                   use the singleton. So we will explicitly create a connection and store it in the
                   ECReportServer for all future calls and prevent as many connections being created
                   as there are Report operations (Add, Update, Save, etc)
                   To make the best use of the ConnectionManagementService, connection should have
                   been started with the ECSession as the parent. But this would be the reports file!
                   So we cannot use multiple sessions from the ConnectionManagementService.
                 */
                ECReportConnectionProvider provider = new ECReportConnectionProvider();
                // Resolving the location also creates the directory and an empty reports file when
                // they do not exist yet, so the file is there before the connection is opened.
                string e = GetECReportInstanceFileLocation();
                this.m_reportsConnection =
                    provider.Open(m_ecSession, e, null, null);
                }

            // Base on instance file, build the object model
            m_reportInstances = getAllReportObjectsFromECReportRepository();
            // The model is built only from m_reportInstances, so anything added through the
            // persistence provider after this point appears in Reports, Templates and Categories
            // only after SaveAndRefreshReportServer or another initialization.
            buildObjectModelFromInstanceList();

            //
            // Add the top level report category if none exists...
            //
            if (this.Categories.Count == 0)
                {
                // call the ECSchema "CreateInstance" and get doubly boxed IECInstance
                IECInstance reportsCategoryInstance;
                reportsCategoryInstance = this.m_schema["REPORT_CATEGORY"].CreateInstance();
                if (null != reportsCategoryInstance)
                    {
                    reportsCategoryInstance.InstanceId = Guid.NewGuid().ToString();
                    // Sets the culture used for the root category's name and label, falling back
                    // to the current culture when there is no session.
                    LocalizedStrings.Culture = m_ecSession == null ?
                        System.Globalization.CultureInfo.CurrentCulture :
                        m_ecSession.Culture;
                    reportsCategoryInstance["CATEGORY_NAME"].StringValue = LocalizedStrings.Reports;
                    reportsCategoryInstance["DISPLAY_LABEL"].StringValue = LocalizedStrings.Reports;
                    // An empty BASE_CATEGORY_ID marks a top-level category: addReportCategory
                    // treats a zero-length id as having no base.
                    reportsCategoryInstance["BASE_CATEGORY_ID"].StringValue = "";
                    m_reportInstances.Add(reportsCategoryInstance);
                    addReportCategory(reportsCategoryInstance);
                    // Only when the root category is the single category is the file saved and
                    // reloaded here; otherwise the category stays in memory only.
                    if (this.Categories.Count == 1)
                        {
                        // Saving writes m_reportInstances, which now holds the new root category,
                        // and the refresh reloads the model from that file. On the reload
                        // Categories is no longer empty, so this branch does not run again.
                        SaveAndRefreshReportServer();
                        }
                    }
                }

            // set the initialized flag to true so that the rest of the palette will accept commands and
            // the ECReportServer will not return null from the static Instance property...
            m_initialized = true;
            }

        /// <summary>
        /// Allow any class to register the renderers for ECReport, etc.
        /// </summary>
        private static void RegisterExtendedTypes()
            {
            ECPropertyPane.SetExtendedTypeWinFormUIEditor(
                ECPropertyPane.CreateExtendedType("EditQuery"), typeof(Bentley.EC.ReportingServices.UI.EditQuery));

            // Register for ReportingServices operations as they are needed for all ECApps...
            // check to see if the provider has already been registered... :
            if (!NavigationServiceFactory.GetService().IsProviderRegistered("Bentley.EC.ReportingServices"))
                NavigationServiceFactory.GetService().AddProvider(new ECReportNavigationProvider());

            // Register for ReportingServices operations as they are needed for all ECApps...
            // check to see if the provider has already been registered... :
            if (!ImageServiceFactory.GetService().IsProviderRegistered("Bentley.EC.ReportingServices"))
                ImageServiceFactory.GetService().AddProvider(new ECReportImageProvider());

            // register for ReportingServices operations as they are needed for all ECApps...
            // check to see if the provider has already been registered... :
            if (!ViewServiceFactory.GetService().IsProviderRegistered("Bentley.EC.ReportingServices"))
                ViewServiceFactory.GetService().AddProvider(new ECReportViewProvider());

            // Register for ReportingServices operations as they are needed for all ECApps...
            // check to see if the provider has already been registered... :
            if (!ContentServiceFactory.GetService().IsProviderRegistered("Bentley.EC.ReportingServices"))
                ContentServiceFactory.GetService().AddProvider(new ECReportContentProvider());

            // Register the new ECReports stuff in the libdef so that the ECPropPane will use it
            AUICommandManager refMgr = Bentley.EC.AbstractUI.AUICommandManager.GetInstance();
            refMgr.RegisterExtension(new ECReportsContextMenuProvider());
            // Register "display and print reports" toolbar button...
            ExtensionDirectory.AddInterfaceImplementation(typeof(IECToolBarProvider),
                typeof(Bentley.EC.ReportingServices.UI.ECReportsContextMenuProvider));
            // Register for the AUICommand Dispatcher operations
            AUICommandExecutor refExe = Bentley.EC.AbstractUI.AUICommandExecutor.GetInstance();
            refExe.RegisterExtension(new CommandExecutor());

            // Register the ECReportEditorRenderer so that we can use eCContent Controls to draw our
            // reports...
            ContentControl.RegisterContentGroupRenderer(
                new Bentley.EC.ReportingServices.UI.ECReportEditorRenderer());
            }

        /// <summary>
        /// Gets the file location of the reports repository.
        /// </summary>
        /// <returns></returns>
        private string GetECReportInstanceFileLocation()
            {
            // The path is cached once found; the configuration is reloaded only when the cached
            // value and the current setting are both empty.
            if (String.IsNullOrEmpty(m_reportInstanceFile))
                {
                m_reportInstanceFile = Configurations.ReportLocation;
                }
            if (String.IsNullOrEmpty(m_reportInstanceFile))
                {
                Configurations.SetConfigurationValues();
                m_reportInstanceFile = Configurations.ReportLocation;
                }
            // A missing file is written at once from m_reportInstances, so it is empty on first
            // run but can receive already-loaded instances if the file is removed later.
            if (!File.Exists(m_reportInstanceFile))
                {
                // try to create directory
                if (!Directory.Exists(Path.GetDirectoryName(m_reportInstanceFile)))
                    {
                    Directory.CreateDirectory(Path.GetDirectoryName(m_reportInstanceFile));
                    }
                // try to create file
                serializeReportXML(m_reportInstanceFile);
                }
            return m_reportInstanceFile;
            }


        /// <summary>
        /// Deserializes all report instances from the the report instance file into a temporary list
        /// of IECInstances.  These instances can be queried by various methods until buildModel is
        /// called to construct the object model.
        /// </summary>
        private IList<IECInstance> getAllReportObjectsFromECReportRepository()
            {
            m_reportInstanceFile = GetECReportInstanceFileLocation();
            // An empty path is caught here, but the File.Exists and Directory calls in
            // GetECReportInstanceFileLocation run first and can throw on it.
            if (m_reportInstanceFile.Length == 0)
                {
                throw ThrowingPolicy.Apply(new EnvironmentalException(LocalizedStrings.InvalidReportInstanceFilePath));
                }
            // Make sure the file exists already...
            if (!File.Exists(m_reportInstanceFile))
                {
                serializeReportXML(m_reportInstanceFile);
                }

            // Get a FileStream and make sure it's not nothing
            FileStream reportInstanceFileStream = new FileStream(m_reportInstanceFile,
                FileMode.Open);
            if (reportInstanceFileStream == null)
                {
                throw ThrowingPolicy.Apply(new IOException(
                    string.Format(System.Globalization.CultureInfo.CurrentCulture,
                    LocalizedStrings.FailedOpeningFileStream, m_reportInstanceFile)));
                }

            // Make sure it's readable
            if (!reportInstanceFileStream.CanRead)
                {
                reportInstanceFileStream.Close();
                throw ThrowingPolicy.Apply(new IOException(
                    string.Format(System.Globalization.CultureInfo.CurrentCulture,
                    LocalizedStrings.ErrorReadingContentsOfFile, m_reportInstanceFile)));
                }

            // Close the stream when we're done
            reportInstanceFileStream.Close();

            // Create the Instance list
            IList<IECInstance> instances = new ECInstanceList();
            // Open a text reader
            XmlTextReader reportInstanceTextReader = new XmlTextReader(m_reportInstanceFile);
            // No external entities or DTDs are fetched while reading the file.
            reportInstanceTextReader.XmlResolver = null;

            // Since the file may not be a valid template or it may be out of date
            // we may find deserialization errors so, to prevent disaster just trap
            // relevant errors and trust in Mother Nature for the rest.
            try
                {
                while (reportInstanceTextReader.Read())
                    {
                    // Get the text node name
                    string elementName = reportInstanceTextReader.Name;
                    // Every element other than the XML declaration and the root is taken as one
                    // serialized instance and read whole with ReadOuterXml, which also moves the
                    // reader past it.
                    if (!String.IsNullOrEmpty(elementName) && (0 != String.Compare(elementName, "xml",
                        System.StringComparison.OrdinalIgnoreCase)) && (0 !=
                        String.Compare(elementName, START_XML_ELEMENT,
                        System.StringComparison.OrdinalIgnoreCase)))
                        {
                        // Dreadfully ugly, but it gets the xml from EC
                        string xmlText = reportInstanceTextReader.ReadOuterXml();
                        // Deserialize it and add it to our instance list
                        ECInstanceXmlStringReader xmlInstanceReader = new
                            ECInstanceXmlStringReader(this.m_schema, xmlText);
                        try
                            {
                            IECInstance instance = xmlInstanceReader.Deserialize();
                            instances.Add(instance);
                            }
                        catch (ECObjectsException e)
                            {
                            // cleanly handle errors.
                            HandlingPolicy.Apply(e);
                            }
                        }
                    }
                }
            catch (XmlException)
                {
                // Prevent an upset customer if an old file is on the disk which
                // can't be upgraded
                // By simply ignoring this exception the file will be overwritten
                // Generated when serialization fails but the file remains not well-formed
                // we'll return the empty instances list
                }
            finally
                {
                reportInstanceTextReader.Close();
                }

            return instances;
            }

        /// <summary>
        /// Serializes the report objects to the report instance file.
        /// </summary>
        /// <param name="fileLocation">File location to save the report instance file to.</param>
        private void serializeReportXML(string fileLocation)
            {
            //writer
            XmlTextWriter writer = new XmlTextWriter(fileLocation, System.Text.Encoding.Default);
            // Formatting and indentation affect only layout; the reader skips whitespace nodes
            // because their name is empty.
            writer.Formatting = Formatting.Indented;
            writer.Indentation = 4;

            // Root node
            writer.WriteStartDocument();
            // The root name must equal START_XML_ELEMENT, since the reader skips that element by
            // this same name.
            writer.WriteStartElement(START_XML_ELEMENT);

            // Use the ECInstanceXMLWriter to do all the instance serialization for us.
            ECInstanceXmlWriter instanceWriter = new ECInstanceXmlWriter();
            if (null != m_reportInstances)
                {
                foreach (IECInstance reportInstance in m_reportInstances)
                    {
                    instanceWriter.Serialize(writer, reportInstance);
                    }
                }

            // Close off the Stream
            writer.WriteEndElement();
            writer.Close();
            }

        /// <summary>
        /// Takes the list of instances and builds the object model from it...
        /// </summary>
        private void buildObjectModelFromInstanceList()
            {
            // The category model is not dependent on any other instances,
            // so build it first
            buildCategoryModel();

            // The template model is also not dependent on any other instances
            // so build it second
            buildTemplateModel();

            // Next, build the main report model
            buildReportModel();

            // Go through and build the f/k relationships
            buildReportTemplateAssociations();

            // Build report-category relationships now if needed...
            buildReportCategoryAssociations();
            }

        /// <summary>
        /// Builds the category model.
        /// </summary>
        private void buildCategoryModel()
            {
            // Left null when the file has no categories; the Categories getter then creates an
            // empty list, which is how initializeReportServer sees a count of zero.
            m_categories = null; // start it out as null...

            foreach (IECInstance reportInstance in m_reportInstances)
                {
                if (reportInstance.ClassDefinition.Name != "REPORT_CATEGORY")
                    continue;

                // Just let addReportCategory handle resolution amongst them and
                // its base categories on its own...
                addReportCategory(reportInstance);
                }
            }

        // recursive function that works up through the baseCategories, so use as helper only
        private void addReportCategory(IECInstance ecInstance)
            {
            // reset it every time 'round - as this could be many recursive calls...
            string baseCategoryInstanceId = "";

            // Only category instances can be passed here; any other class is rejected as a usage
            // error.
            if (ecInstance.ClassDefinition.Name != "REPORT_CATEGORY")
                throw ThrowingPolicy.Apply(new ProgrammerException(
                    string.Format(System.Globalization.CultureInfo.CurrentCulture,
                    LocalizedStrings.InvalidReportCategoryType, ecInstance.ClassDefinition.Name)));

            // bail out incase we already have this category...
            if (null != GetCategoryById(ecInstance.InstanceId))
                return;

            IECPropertyValue baseCategoryProperty =
                ecInstance.GetPropertyValue("BASE_CATEGORY_ID");
            if ((null != baseCategoryProperty) && (!baseCategoryProperty.IsNull))
                {
                baseCategoryInstanceId = baseCategoryProperty.StringValue;
                }

            // A base category found later in the list is built first by recursion, so a child
            // always links to its parent no matter what order the instances appear in the file. A
            // base id that matches no category leaves BaseCategory null.
            if ((baseCategoryInstanceId.Length > 0) && (null ==
                GetCategoryById(baseCategoryInstanceId)))
                {
                // find the base instance...
                foreach (IECInstance reportInstance in m_reportInstances)
                    {
                    if (reportInstance.ClassDefinition.Name != "REPORT_CATEGORY")
                        continue;
                    // Make sure you are looking at an "ECReportCategory"
                    if (baseCategoryInstanceId == reportInstance.InstanceId)
                        {
                        addReportCategory(reportInstance);
                        }
                    }
                }

            ECReportCategory newCategory = new ECReportCategory(ecInstance);
            // Resolves to null when the base id is empty or no category with that id exists.
            newCategory.BaseCategory = GetCategoryById(baseCategoryInstanceId);
            // add to my collection...
            if (null == m_categories)
                m_categories = new List<IECReportCategory>();
            m_categories.Add(newCategory);
            }


        /// <summary>
        /// Gets a category by its instanceId
        /// </summary>
        /// <param name="instanceId">The InstanceId</param>
        /// <returns>Category if found, otherwise null.</returns>
        public IECReportCategory GetCategoryById(string instanceId)
            {
            if (null == m_categories)
                return null;
            foreach (IECReportCategory category in m_categories)
                {
                if (category.Instance.InstanceId == instanceId)
                    {
                    return category;
                    }
                }
            return null;
            }

        /// <summary>
        /// Gets a report by its instanceId
        /// </summary>
        /// <param name="instanceId">The InstanceId</param>
        /// <returns>Report if found, otherwise null.</returns>
        public IECReport GetReportById(string instanceId)
            {
            // Needs m_reports to have been built; buildReportModel runs before any association
            // step for that reason.
            foreach (IECReport report in m_reports)
                {
                if (report.Instance.InstanceId == instanceId)
                    {
                    return report;
                    }
                }
            return null;
            }

        /// <summary>
        /// Gets a report template by its instanceId
        /// </summary>
        /// <param name="instanceId">The InstanceId</param>
        /// <returns>Report template if found, otherwise null.</returns>
        public IECReportTemplate GetTemplateById(string instanceId)
            {
            foreach (IECReportTemplate reportTemplate in m_templates)
                {
                if (reportTemplate.Instance.InstanceId == instanceId)
                    {
                    return reportTemplate;
                    }
                }
            return null;
            }

        private void buildTemplateModel()
            {
            m_templates = new List<IECReportTemplate>();
            foreach (IECInstance reportInstance in m_reportInstances)
                {
                foreach (IECReportTemplateFactory templateFactory in m_reportTemplateFactories)
                    {
                    // A single instance can yield more than one template if several factories
                    // share the same template class name.
                    if (reportInstance.ClassDefinition.Name == templateFactory.ReportTemplateClass.Name)
                        {
                        m_templates.Add(templateFactory.GetReportTemplateFromInstance(reportInstance));
                        }
                    }
                }
            }

        /// <summary>
        /// Builds the report model.
        /// </summary>
        private void buildReportModel()
            {
            m_reports = new List<IECReport>();
            foreach (IECInstance reportInstance in m_reportInstances)
                {
                if (reportInstance.ClassDefinition.Name != "REPORT")
                    continue;

                ECReport newReport = new ECReport(reportInstance);

                // Add this Report to the file wide list
                m_reports.Add(newReport);
                }
            }



        /// <summary>
        /// Builds the report template associations.
        /// </summary>
        private void buildReportTemplateAssociations()
            {
            foreach (IECInstance relationshipInstance in m_reportInstances)
                {
                IECRelationshipInstance relationship;
                relationship = relationshipInstance as IECRelationshipInstance;
                if (null == relationship)
                    continue;

                // Relationships whose report or template is missing are logged and skipped, so one
                // broken link does not stop the load.
                bool isTemplateRelationship = relationship.ClassDefinition.Name == "REPORT_HAS_TEMPLATE" ||
                    relationship.ClassDefinition.Name == "REPORT_HAS_DEFAULT_TEMPLATE";

                if (isTemplateRelationship)
                    {
                    // Get the report instance
                    IECReport associatedReport = GetReportById(relationship.Source.InstanceId);
                    if (null == associatedReport)
                        {
                        s_logInstance.error("Unable to find report {0} from relationship {1}",
                            relationship.Source.InstanceId, relationship.InstanceId);
                        continue;
                        }
                    // Get the template instance referenced by the relationship
                    IECReportTemplate template = GetTemplateById(relationship.Target.InstanceId);
                    if (null == template)
                        {
                        s_logInstance.error("Unable to find report template {0} from relationship {1}",
                            relationship.Target.InstanceId, relationship.InstanceId);
                        continue;
                        }

                    // set the template in the report
                    if (relationship.ClassDefinition.Name == "REPORT_HAS_TEMPLATE")
                        {
                        associatedReport.SupportedTemplates.Add(template);
                        }
                    else
                        {
                        // With more than one default-template relationship for a report, the last
                        // one read wins.
                        associatedReport.DefaultTemplate = template;
                        }
                    }
                }
            }

        private void buildReportCategoryAssociations()
            {
            foreach (IECInstance relationshipInstance in m_reportInstances)
                {
                if (relationshipInstance.ClassDefinition.Name != "CATEGORY_HAS_REPORT")
                    {
                    continue; // to the next one...
                    }

                // Only CATEGORY_HAS_REPORT instances reach this point, so the cast is expected to
                // succeed.
                IECRelationshipInstance relationship =
                    relationshipInstance as IECRelationshipInstance;

                // Get the category instance
                IECReportCategory associatedCategory =
                    GetCategoryById(relationship.Source.InstanceId);
                if (null == associatedCategory)
                    {
                    s_logInstance.error("Unable to find category {0} from relationship {1}",
                        relationship.Source.InstanceId, relationship.InstanceId);
                    continue;
                    }

                // Get the report instance referenced by the relationship
                IECReport associatedReport = GetReportById(relationship.Target.InstanceId);
                if (null == associatedReport)
                    {
                    s_logInstance.error("Unable to find report {0} from relationship {1}",
                        relationship.Target.InstanceId, relationship.InstanceId);
                    continue;
                    }

                // Set the categories...
                associatedCategory.Reports.Add(associatedReport);
                // A report with several category relationships keeps the last one read as its
                // Category but appears in the Reports list of every matching category.
                associatedReport.Category = associatedCategory;
                }
            }


        #region BuildObjectModel helpers
        /// <summary>
        /// Helper function to query the loaded list of instances returns
        /// the instance with the matching instanceId if it exists, otherwise
        /// returns null.
        /// </summary>
        /// <param name="instanceId">InstanceId of instance to find.</param>
        /// <returns>Instance with InstanceId equal to the parameter, otherwise null.</returns>
        internal IECInstance getInstanceFromId(string instanceId)
            {
            // Linear search over every loaded instance; returns the first match when ids repeat.
            foreach (IECInstance instance in m_reportInstances)
                {
                if (instance.InstanceId == instanceId)
                    {
                    return instance;
                    }
                }
            return null;
            }


        /// <summary>
        /// Given a specific report template looks up the report template factory that created it.
        /// Throws if no registered factory matches.
        /// </summary>
        /// <param name="reportTemplate">The Template.</param>
        /// <returns>The report template factory of the template.</returns>
        public IECReportTemplateFactory GetTemplateFactoryForTemplate(IECReportTemplate
            reportTemplate)
            {
            foreach (IECReportTemplateFactory candidate in m_reportTemplateFactories)
                {
                // Matching uses the factory's full runtime type name, so a template stores the
                // namespace-qualified class name of the factory that made it.
                if (candidate.GetType().ToString() == reportTemplate.ReportTemplateFactoryName)
                    {
                    return candidate;
                    }
                }
            // Reached when the template's factory is not among the registered ones, for example
            // when its assembly was not installed.
            throw ThrowingPolicy.Apply(new ProgrammerException(
                string.Format(System.Globalization.CultureInfo.CurrentCulture,
                LocalizedStrings.InvalidTemplateFactory, reportTemplate.Name)));
            }
        #endregion
        #endregion
        #region Public methods
        public static ECReportServer Instance
            {
            get
                {
                // Null until initializeReportServer has run to the end, so a failed initialization
                // leaves callers with no instance rather than a half-built one.
                return m_initialized ? m_instance : null;
                }
            }

        public RepositoryConnection Connection
            {
            get
                {
                return this.m_connection;
                }
            set
                {
                this.m_connection = value;
                }
            }
        public RepositoryConnection ReportsConnection
            {
            get
                {
                return this.m_reportsConnection;
                }
            set
                {
                this.m_reportsConnection = value;
                }
            }

        /// <summary>
        /// Set DisableExport to true to prevent GFC Report Exports from occurring from all entry
        /// points.
        /// </summary>
        public bool DisableExport
            {
            get
                {
                return m_disableExport;
                }
            set
                {
                m_disableExport = value;
                }
            }

        /// <summary>
        /// List of reports.
        /// </summary>
        public IList<IECReport> Reports
            {
            get
                {
                if (null == m_reports)
                    {
                    m_reports = new List<IECReport>();
                    }
                return m_reports;
                }
            }

        /// <summary>
        /// List of templates.
        /// </summary>
        public IList<IECReportTemplate> Templates
            {
            get
                {
                if (null == m_templates)
                    {
                    m_templates = new List<IECReportTemplate>();
                    }
                return m_templates;
                }
            }

        /// <summary>
        /// Schema representing report objects, holds internal state of schema of IECInstances.
        /// </summary>
        public IECSchema ReportSchema
            {
            get
                {
                return m_schema;
                }
            }

        /// <summary>
        /// Gets the categories.
        /// </summary>
        /// <value>The categories.</value>
        public IList<IECReportCategory> Categories
            {
            get
                {
                if (m_categories == null)
                    {
                    m_categories = new List<IECReportCategory>();
                    }
                return m_categories;
                }
            }

        /// <summary>
        /// The ReportingServices report instance list.
        /// </summary>
        internal IList<IECInstance> AllReportInstances
            {
            get
                {
                if (null == m_reportInstances)
                    {
                    m_reportInstances = new List<IECInstance>();
                    }
                return m_reportInstances;
                }
            }


        /// <summary>
        /// Gets all report template factories.
        /// </summary>
        public IList<IECReportTemplateFactory> TemplateFactories
            {
            get
                {
                return m_reportTemplateFactories;
                }
            }

        /// <summary>
        /// Each read loads the configured assembly and creates a new factory, or gives null when no
        /// default is configured or none can be made.
        /// </summary>
        public static IECReportTemplateFactory DefaultTemplateFactory
            {
            get
                {
                // Returns the default Report Template Factory set in the configuration file...
                if (Configurations.DefaultExtension != null)
                    {
                    return createTemplateFactoryFromReportDefinition(
                        Configurations.DefaultExtension);
                    }
                else
                    return null;
                }
            }

        #endregion
        }
    }
