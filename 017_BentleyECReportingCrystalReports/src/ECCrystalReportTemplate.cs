/*
 * Wraps an ECInstance of the Crystal template class and exposes its name, its resolved template
 * file path and the factory type name. TemplateLocation maps a stored path that begins with the
 * configured-folder placeholder onto that folder, returns a path that exists as given, and
 * otherwise resolves it relative to the configured folder. Clone copies the wrapper and gives the
 * copy its own cloned instance.
 */
using System;
using Bentley.EC;
using Bentley.ECObjects;
using Bentley.ECObjects.DataAccess;
using Bentley.ECObjects.ECObjectsException;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECObjects.Instance;
using Bentley.EC.ReportingServices;
using Bentley.Exceptions;
using Bentley.ECSystem.Configuration;
using System.IO;

namespace Bentley.EC.Reporting.CrystalReports
    {
	/// <summary>
	/// Describes class for CrystalReportTemplate
	/// </summary>
	public class ECCrystalReportTemplate : IECCrystalReportTemplate
        {
        private IECInstance m_reportTemplateInstance = null;

        /// <summary>
        /// Full type name of CrystalReportTemplateFactory, returned by ReportTemplateFactoryName.
        /// </summary>
        private const string ReportTemplateFactory = "Bentley.EC.Reporting.CrystalReports.CrystalReportTemplateFactory";

        protected internal ECCrystalReportTemplate(IECInstance ecInstance)
            {
            this.m_reportTemplateInstance = ecInstance;
            }

        public IECInstance Instance
            {
            get { return (this.m_reportTemplateInstance); }
            set { this.m_reportTemplateInstance = value; }
            }

        public String Name
            {
            get
            {
            return this.m_reportTemplateInstance["TEMPLATE_NAME"].StringValue;
            }
            }

        public String TemplateLocation
		{
		get
		    {
		    String workpath = this.m_reportTemplateInstance["TEMPLATE_LOCATION"].StringValue;

		    String templatefolder = ConfigurationRoot.GetAppSetting("ECReportingCrystalReportTemplates");
		    // Plain concatenation: "$(ECReportingCrystalReportTemplates)\Sales.rpt" with folder
		    // "Templates" gives "Templates\Sales.rpt", so the separator must come from the stored
		    // path.
		    if (workpath.StartsWith("$(ECReportingCrystalReportTemplates)", StringComparison.OrdinalIgnoreCase))
				{
				return (templatefolder + (workpath.Substring("$(ECReportingCrystalReportTemplates)".Length)));
				}
			if (File.Exists(workpath) == true)
				{
				return workpath;
				}
			return (Configurations.EvaluateRelativePath(templatefolder,workpath));
		    }
		    }

		public string ReportTemplateFactoryName
		    {
			get 
			    {
				return (ReportTemplateFactory);
			    }
		    }		

		#region ICloneable Members

		public object Clone()
		    {
		    ECCrystalReportTemplate rslt = this.MemberwiseClone() as ECCrystalReportTemplate;
			// Replaces the instance reference that MemberwiseClone copied with the instance's own
			// Clone result, so the copy does not hold the original's instance object.
			rslt.Instance = ((ICloneable)this.Instance).Clone() as IECInstance;
			return rslt;
		    }

		#endregion

	    }
	}
