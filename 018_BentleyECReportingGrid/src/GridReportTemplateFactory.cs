/*
 * Creates grid report templates and shows a report's query results in a grid. GenerateReport shows
 * the grid either as a tab in the report UI or in a separate QueryResultsForm, depending on the
 * server's tab-view setting. When the query returns no data, the control or form is discarded and
 * a message is shown instead. The first factory constructed also decides, once for the whole
 * process, whether the Export context-menu extensions are registered. Templates come either from a
 * stored instance of GRID_REPORT_TEMPLATE or from a default instance that is created lazily.
 */
using System.Windows.Forms;
using System.Globalization;

using Bentley.EC.Controls;
using Bentley.General.Excel;
using Bentley.UI.Controls.WinForms;
using Bentley.EC.AbstractUI;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.EC.Presentation.Queries;
using Bentley.EC.Presentation.UI;
using Bentley.ECObjects;
using Bentley.ECObjects.Schema;
using Bentley.EC.ReportingServices.Properties;
using Bentley.ECObjects.Instance;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Metadata;
using Bentley.EC.Presentation.Navigation;
using Bentley.ECObjects.Instance.Support;
using Bentley.EC.Presentation.Cache;
using Bentley.ECObjects.Standards;
using Bentley.EC.Presentation.View;
using Bentley.ECObjects.Queries;
using Bentley.ECObjects.OnDemand;
using Bentley.ECObjects.ECObjectsException;
using Bentley.Collections;
using Bentley.Common.Serialization;
using Bentley.ECSystem.Extensibility;
using Bentley.ECObjects.Utility;
using Bentley.Exceptions;

namespace Bentley.EC.Reporting.Grid
{
    /// <summary>
    /// Factory for creating GridReportTemplate objects.
    /// </summary>
    public class GridReportTemplateFactory : IECReportTemplateFactory, IECReportPresentationDescriptor
    {
        #region Members

        IECClass m_reportTemplateClass = null;                  //the ReportTemplate class
        /// <summary>
        /// Static, so the check in the constructor applies to every factory instance in the
        /// process.
        /// </summary>
        static bool s_extensionInitialized                      //to avoid multiple registering of commands
                        = false;
        internal const string EC_GRIDREPORT_TEMPLATE_CLASSNAME = "GRID_REPORT_TEMPLATE";
        /// <summary>
        /// Built on first access and then reused.
        /// </summary>
        private IECReportTemplate m_defaultTemplate = null;     //Factory implicitly creates a default template.

        #endregion Members

        #region Constructors
        #endregion
        #region Methods
        /// <summary>
        /// Constructor
        /// </summary>
        public GridReportTemplateFactory()
        {
            // The flag is set whether or not the extensions were registered, so a later factory
            // never registers them.
            if (!s_extensionInitialized)
            {
                ReportDefinition reportDefinition = Bentley.EC.ReportingServices.Configurations.GetReportDefinition(GridReportTemplate.ReportTemplateFactory);

                if (reportDefinition != null && reportDefinition.ShowExportMenuOption)
                {
                    AUICommandManager.GetInstance().RegisterExtension(new GridReportContextMenuExtension());
                    AUICommandExecutor.GetInstance().RegisterExtension(new GridReportContextMenuExecutorExtension());
                }

                s_extensionInitialized = true;
            }
        }

        public void GenerateReport(RepositoryConnection dataConnection, RepositoryConnection reportsConnection, IECReport report, IECReportTemplate reportTemplate, IExtendedParameters extendedParameters)
        {
            // The only check is that the report has a query; the template argument does not affect
            // the result.
            if (IsReportValidForTemplate(report, reportTemplate))
            {
                bool noResults = false;

                if (ECReportServer.Instance.EnableTabView)
                {
                    // When a grid tab with this report name already exists, nothing new is created
                    // and no message is shown.
                    if (!ECReportUI.ShowExistingReport(report.Name, "Grid"))
                    {
                        GridReport gr = new GridReport(dataConnection, reportsConnection, report.Query);
                        if (gr.IsDataPresent())
                        {
                            ECReportUI.AddReportTab(gr, report.Name, "Grid");
                        }
                        else
                        {
                            // The unused control is disposed so that it is not kept.
                            gr.Dispose();
                            noResults = true;
                        }
                    }
                }
                else
                {
                    // The form is built and docked before the data check, so it is closed again
                    // when there is no data.
                    QueryResultsForm rsf = new QueryResultsForm(dataConnection, reportsConnection, report.Query);
                    if (rsf.ContainedReport.IsDataPresent())
                    {
                        rsf.Show();
                    }
                    else
                    {
                        noResults = true;
                        rsf.Close();
                    }
                }

                // Both display paths share this one message when no data is found.
                if (noResults)
                {
                    string messageText = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.NoReportData, report.DisplayLabel);
                    RightToLeftAwareMessageBox.Show(messageText, LocalizedStrings.NoReportDataCaption,
                        MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
                }
            }
        }

        #endregion Methods

        #region IECReportTemplateFactory Members

        public IECClass ReportTemplateClass
        {
            get 
            {
                // A class object with the grid template class name is built on first use and
                // cached. GetReportTemplateFromInstance compares only its name.
                if (m_reportTemplateClass == null)
                {
                    m_reportTemplateClass = new ECClass(GridReportTemplateFactory.EC_GRIDREPORT_TEMPLATE_CLASSNAME, false);
                }

                return m_reportTemplateClass;
            }
        }


        /// <summary>
        /// Gets the internal ReportTemplate object.
        /// </summary>
        public IECReportTemplate DefaultTemplate
        {
            get
            {
                if (m_defaultTemplate == null)
                {
                    // The default instance comes from the report schema's class definition, and
                    // its TEMPLATE_NAME is set to the localized default name.
                    m_defaultTemplate = new GridReportTemplate(ECReportServer.Instance.ReportSchema[(GridReportTemplateFactory.EC_GRIDREPORT_TEMPLATE_CLASSNAME)].CreateInstance());
                    m_defaultTemplate.Instance["TEMPLATE_NAME"].StringValue = LocalizedStrings.DefaultTemplate;
                }
                return m_defaultTemplate;
            }
        }

        public IECReportTemplate GetReportTemplateFromInstance(IECInstance ecInstance)
        {
            // Instances of any other class are rejected with a ClassNotFound exception raised
            // through the throwing policy.
            if (ecInstance.ClassDefinition.Name != ReportTemplateClass.Name)
                throw ThrowingPolicy.Apply(new ClassNotFound(LocalizedStrings.InvalidECInstanceType));

            GridReportTemplate template = new GridReportTemplate(ecInstance);
            return template;
        }

        //Report is compatible with ANY template in this dll
        public bool IsReportValidForTemplate(IECReport report, IECReportTemplate reportTemplate)
        {
            // A report with no query cannot be shown in a grid.
            if (report.Query == null)
                return false;

            return true;
        }

        #endregion

        #region IECReportPresentationDescriptor Members

        public string RightClickDisplay
        {
            get {return LocalizedStrings.OpenInGrid;}
        }

        public string FactoryDescription
        {
            get { return LocalizedStrings.GridTemplates; }
        }

        public bool IsRightClickEnabled
        {
            get { return true; }
        }


        #endregion
    }
}
