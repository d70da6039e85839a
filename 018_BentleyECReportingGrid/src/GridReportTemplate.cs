using System;
using System.Windows.Forms;
using Bentley.Collections;
using Bentley.EC.Persistence;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Content;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.Queries;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.ReportingServices.Properties;

namespace Bentley.EC.Reporting.Grid
{
    /// <summary>
    /// Contains data from ECInstance corresponding to a GRID_REPORT_TEMPLATE class.
    /// </summary>
    public class GridReportTemplate : IECReportTemplate, ICloneable
    {
        /// <summary>
        /// Factory attribute in the ECReportFactoryConfiguration.config file (corresponding to the current ReportTemplateFactory)
        /// </summary>
        internal const string ReportTemplateFactory = "Bentley.EC.Reporting.Grid.GridReportTemplateFactory";

        IECInstance m_reportTemplateInstance;

        /// <summary>
        /// Gets the ECInstance corresponding to the ReportTemplate class.
        /// </summary>
        public IECInstance Instance
        {
            get { return m_reportTemplateInstance; }
            set { m_reportTemplateInstance = value; }
        }

        /// <summary>
        /// Constructs a GridReportTemplate object given an ECInstance
        /// </summary>
        /// <param name="ecInstance">The ECInstance to use for creating this ReportTemplate.</param>
        internal protected GridReportTemplate(IECInstance ecInstance)
        {
            this.m_reportTemplateInstance = ecInstance;
        }

        /// <summary>
        /// Gets the name of the factory that creates this ReportTemplate.
        /// </summary>
        public string ReportTemplateFactoryName
        {
            get { return GridReportTemplate.ReportTemplateFactory; }
        }

        /// <summary>
        /// Gets the name of the report template from the ECInstance
        /// </summary>
        public string Name
        {
            // Reads TEMPLATE_NAME from the backing instance; this throws if the instance is null
            // or lacks that property.
            get { return this.m_reportTemplateInstance["TEMPLATE_NAME"].StringValue; }
        }

        /// <summary>
        /// Gets a copy of this object.
        /// </summary>
        public object Clone()
        {
            // MemberwiseClone copies the factory-independent fields, but the instance reference
            // would still be shared, so it is replaced on the next line.
            GridReportTemplate newTemplate = this.MemberwiseClone() as GridReportTemplate;
            // The copy gets its own instance, so editing TEMPLATE_NAME on a clone leaves the
            // source template unchanged; the instance must implement ICloneable or the cast
            // throws.
            newTemplate.Instance = ((ICloneable)this.Instance).Clone() as IECInstance;
            return newTemplate;
        }
    }
}
