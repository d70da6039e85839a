/*
 * Plugs Crystal Reports templates into the EC reporting framework: it defines the template ECClass
 * with a location property, wraps instances of that class as ECCrystalReportTemplate, checks
 * templates against a report's query, and runs reports. GenerateReport checks the template,
 * validates it with IsReportValidForTemplate, fetches query results from ECReportServer and passes
 * them to ShowReport, which opens either a report tab or a standalone form. m_report is set in
 * GenerateReport and read by ShowReport, so ShowReport depends on that call order. Validation
 * loads the template file, matches each search class or one of its base classes to a report table
 * ignoring case, then requires at least one selected property name to equal a report field name
 * exactly.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Bentley.EC;
using Bentley.ECObjects;
using Bentley.ECObjects.DataAccess;
using Bentley.ECObjects.ECObjectsException;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.UI;
using Bentley.ECSystem;
using Bentley.ECSystem.Repository;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Persistence;
using System.IO;
using Bentley.ECObjects.XML;
using Bentley.Exceptions;
using System.Windows.Forms;

using Bentley.UI.Controls.WinForms;

using CrystalDecisions.CrystalReports.Engine;
using Bentley.UI.Threading;
using Bentley.UI; 

namespace Bentley.EC.Reporting.CrystalReports
    {
    /// <summary>
    /// A class for a factory for reports.
    /// </summary>
	public class CrystalReportTemplateFactory : IECReportTemplateFactory, IECReportPresentationDescriptor, IECReportMultiTemplateSupport
	    {
	    /// <summary>
	    /// Name of the string property that stores the template file path;
	    /// ECCrystalReportTemplate.TemplateLocation reads the same property name.
	    /// </summary>
	    internal const string EC_TEMPLATE_LOCATION_PROPERTY = "TEMPLATE_LOCATION";
	    internal const string EC_TEMPLATE_LOCATION_PROPERTY_DL = "Template Location";
	    /// <summary>
	    /// Class name that EditTemplate looks up in the report schema;
	    /// GetReportTemplateFromInstance accepts only instances whose class has the same name as
	    /// ReportTemplateClass, which is built with this name.
	    /// </summary>
	    internal const string EC_CRYSTALREPORT_TEMPLATE_CLASSNAME = "CRYSTAL_REPORT_TEMPLATE";
	    /// <summary>
		/// Constructor
		/// </summary>
	    public CrystalReportTemplateFactory()
		{
		// Registers EditLocation as the property-pane editor for the "EditLocation" extended type,
		// which the location property is given below, so editing that property in the pane opens
		// this editor.
		ECPropertyPane.SetExtendedTypeWinFormUIEditor(ECPropertyPane.CreateExtendedType("EditLocation"), typeof(EditLocation));
		}

	    /// <summary>
	    /// A class that reports can use to create a persistable ECReportTemplate.
	    /// </summary>
	    public IECClass ReportTemplateClass
			{
			get
			    {
			    // Built once per factory object and cached, so later reads return the same class
			    // object and the location property is added only once.
			    if (m_reportTemplateClass == null)
				{
				m_reportTemplateClass = new ECClass(EC_CRYSTALREPORT_TEMPLATE_CLASSNAME, false);

				IECProperty templateLocationProperty = new ECProperty(EC_TEMPLATE_LOCATION_PROPERTY, ECObjects.ECObjects.StringType);
				templateLocationProperty.DisplayLabel = LocalizedStrings.TemplateLocation;

				templateLocationProperty.SetCustomAttribute((ECPropertyPane.CreateExtendedType("EditLocation")));
				ECPropertyPane.SetPriority(templateLocationProperty, 39999);
				m_reportTemplateClass.Add(templateLocationProperty);
				}
			    return m_reportTemplateClass;
			    }
			}

	    /// <summary>
	    /// Gets the default template for the report factory
	    /// </summary>
	    public IECReportTemplate DefaultTemplate
		{
		// There is no default template; callers get null and must supply one or create one, for
		// example through EditTemplate with a null argument.
		get { return null; }
		}

		/// <summary>
		/// Creates a report template from the given instance.
		/// </summary>
		/// <param name="ecInstance">Instance of the report template class</param>
		/// <returns>Report template wrapping the instance</returns>
	    public IECReportTemplate GetReportTemplateFromInstance(IECInstance ecInstance)
		{
		// Only the class name is compared, by exact case-sensitive string equality; the schema of
		// the instance's class is not checked.
		if (ecInstance.ClassDefinition.Name != ReportTemplateClass.Name)
		    {
		    throw ThrowingPolicy.Apply(new ClassNotFound(LocalizedStrings.InvalidECInstanceType));
			}
		ECCrystalReportTemplate rt = new ECCrystalReportTemplate(ecInstance);
		return (rt);
		}

	    /// <summary>
	    /// Runs a specific report and shows it.
	    /// </summary>
	    /// <param name="dataConnection">Connection to be used for reading data</param>
	    /// <param name="reportsConnection">Connection to be used for reading/writing report and templates information</param>
	    /// <param name="report">Report to be run</param>
	    /// <param name="reportTemplate">Template to be used</param>
	    /// <param name="extendedParameters">Extended parameters for the query</param>
	    public void GenerateReport(RepositoryConnection dataConnection, RepositoryConnection reportsConnection,
		IECReport report, IECReportTemplate reportTemplate, Bentley.Collections.IExtendedParameters extendedParameters)
		{
		if (reportTemplate == null)
		    {
		    throw ThrowingPolicy.Apply(new ProgrammerException(LocalizedStrings.InvalidECReportTemplate));
		    }

		IECCrystalReportTemplate crystalReportTemplate = reportTemplate as IECCrystalReportTemplate;
		if (reportTemplate == null)
		    {
		    throw ThrowingPolicy.Apply(new ProgrammerException(LocalizedStrings.InvalidECReportTemplate));
		    }

		// Stored for ShowReport, which reads the report's name and passes the report to the
		// viewer, so this must be set before ShowReport runs.
		m_report = report;

		// Validation throws when the template file is missing; when it returns false, nothing is
		// shown and no message is given.
		if (IsReportValidForTemplate(report, crystalReportTemplate) == true)
		    {
				using (QueryResults resultSet = ECReportServer.Instance.GetQueryResults(report, extendedParameters))
		    {
		    // With zero results, a message naming the report's display label is shown instead of
		    // an empty report.
		    if (resultSet.Count > 0)
			{
                ShowReport(crystalReportTemplate, resultSet);
			}
		    else
			{
			string message = String.Format(System.Globalization.CultureInfo.CurrentCulture, LocalizedStrings.NoReportData, report.DisplayLabel);
			Bentley.UI.Controls.WinForms.RightToLeftAwareMessageBox.Show(message, LocalizedStrings.NoReportDataCaption, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
			}
		    }
		}
	    }

		private void ShowReport(IECCrystalReportTemplate crystalTemplate, QueryResults results)
		    {
		    // TemplateLocation resolves the configured folder placeholder and relative paths each
		    // time it is read, so the path is resolved again here.
		    string templatePath = crystalTemplate.TemplateLocation;
		    if (File.Exists(templatePath) == false)
				{
				String errSt = String.Format(System.Globalization.CultureInfo.CurrentCulture, LocalizedStrings.TemplatePathNotExist, templatePath);
				throw ThrowingPolicy.Apply(new FileNotFoundException(errSt));
				}

			
			// In tab mode an open tab for this report name and the "Crystal" key is reused; a new
			// CrystalReport tab is created only when ShowExistingReport returns false.
			if (ECReportServer.Instance.EnableTabView)
		    {
		    if (false == ECReportUI.ShowExistingReport(m_report.Name, "Crystal"))
			{
			CrystalReport rpt = new CrystalReport(m_report, templatePath, results);
			ECReportUI.AddReportTab(rpt, m_report.Name, "Crystal");
			}
		    }
		else
		    {
		    CrystalReportForm reportForm = new CrystalReportForm(m_report, templatePath, results);
			// In form mode the form is shown only when its contained report reports data present;
			// otherwise nothing is displayed.
			if (reportForm.ContainedReport.IsDataPresent())
				{
				reportForm.ContainedReport.Show();
				reportForm.Show();
				}
			}
		}

	    public bool IsReportValidForTemplate(IECReport report, IECReportTemplate reportTemplate)
		{
		IECCrystalReportTemplate crystalReportTemplate = reportTemplate as IECCrystalReportTemplate;
		if (crystalReportTemplate == null)
		    {
		    throw ThrowingPolicy.Apply(new ProgrammerException(LocalizedStrings.InvalidECReportTemplate));
		    }

		string templatePath = crystalReportTemplate.TemplateLocation;
		if (File.Exists(templatePath) == false)
		    {
		    string error_message = String.Format(System.Globalization.CultureInfo.CurrentCulture,
				LocalizedStrings.TemplatePathNotExist, templatePath);
		    throw ThrowingPolicy.Apply(new FileNotFoundException(error_message));
		    }

		//determine if the template is valid for the report
		if (report.Query == null)
		    {
		    // Without a query there are no search classes or selected properties to match, so the
		    // template is rejected.
		    return false;
		    }

		// The template document is loaded only to read its tables and fields, and is disposed when
		// the check ends.
		using (ReportDocument crystalReport = new ReportDocument())
		{
	    crystalReport.Load(templatePath);

		// Keys are table names upper-cased with the invariant culture, so a class named "pump"
		// finds a table named "Pump".
		Dictionary<string, string> crystalTables = new Dictionary<string, string>();
		for (int iTable = 0; iTable < crystalReport.Database.Tables.Count; iTable++)
		    {
		    crystalTables.Add(crystalReport.Database.Tables[iTable].Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture),
				crystalReport.Database.Tables[iTable].Name);
		    }

		// Every non-relationship search class must map to a table directly or through a base
		// class; for relationship classes only the source constraint classes are checked. Example:
		// class Pump deriving from Equipment passes when the report has a table "EQUIPMENT".
		for (int i = 0; i < report.Query.SearchClasses.Count; i++)
		    {
			IECClass searchClass = report.Query.SearchClasses[i].Class;
			IECRelationshipClass relationshipClass = searchClass as IECRelationshipClass;
			if (relationshipClass == null)
			{
				if (!ClassExistsInCrystalReport(searchClass, crystalTables))
				{
					return false;
				}
			}
			else
			{
				foreach (IECRelationshipConstraintClass relationshipClassSource in relationshipClass.Source.GetClasses())
				{
					if (!ClassExistsInCrystalReport(relationshipClassSource.Class, crystalTables))
					{
						return false;
					}
				}
			}
		    }

		/*
		 * Check if any selected property exists in the Crystal Report
		 * Otherwise, there will be no data to show
		 */
		StringCollection columns = new StringCollection();
		if ((report.Query != null) && (report.Query.SelectClause.SelectedProperties != null))
		    {
		    foreach (IECProperty selectedProp in report.Query.SelectClause.SelectedProperties )
			{
			columns.Add(selectedProp.Name);
			}
		    }

		// Field names from all tables go into one set, a name shared by two tables kept once; the
		// default comparer makes lookups case-sensitive.
		Dictionary<string, string> crystalFields = new Dictionary<string, string>();
		for (int iTable = 0; iTable < crystalReport.Database.Tables.Count; iTable++)
		    {
		    for (int iField = 0; iField < crystalReport.Database.Tables[iTable].Fields.Count; iField++)
			{
			if (!crystalFields.ContainsKey(crystalReport.Database.Tables[iTable].Fields[iField].Name))
			    {
			    crystalFields.Add(crystalReport.Database.Tables[iTable].Fields[iField].Name, crystalReport.Database.Tables[iTable].Fields[iField].Name);
			    }
			}
		    }

		// One matching selected property is enough: with selected properties Name and Tag and only
		// a field Tag in the report, the count is 1 and the template is accepted. With no selected
		// properties the count stays 0 and the template is rejected.
		int matchingFieldCount = 0;
		foreach (String column in columns)
		    {
		    if (crystalFields.ContainsKey(column))
			{
			matchingFieldCount += 1;
			}
		    }
		if (matchingFieldCount == 0)
		    {
		    return false;
		    }
		return true;
		}
		}

	    /// <summary>
	    /// With a null template a new instance of the schema's template class is wrapped and the
	    /// caption switches to the create text; templates of other kinds are rejected. The result
	    /// is whatever the edit form returns.
	    /// </summary>
	    public IECReportTemplate EditTemplate(IECReportTemplate reportTemplate)
		{
		string dialogCaption = LocalizedStrings.EditTemplate;
		if (reportTemplate == null)
		    {
		    reportTemplate = new ECCrystalReportTemplate(ECReportServer.Instance.ReportSchema[EC_CRYSTALREPORT_TEMPLATE_CLASSNAME].CreateInstance());
		    dialogCaption = LocalizedStrings.CreateNewTemplate;
		    }
		else if (!(reportTemplate is IECCrystalReportTemplate))
		    {
		    throw ThrowingPolicy.Apply(new ClassNotFound(LocalizedStrings.InvalidECReportTemplate));
		    }

		EditCrystalReportTemplateForm template = new EditCrystalReportTemplateForm(reportTemplate, dialogCaption);
		IECReportTemplate crtemplate = template.EditCrystalReportTemplate();
		return (crtemplate);
		}

	    /// <summary>
	    /// Walks up the base classes depth-first and stops at the first match, using the same
	    /// upper-cased names as the table keys.
	    /// </summary>
	    private bool ClassExistsInCrystalReport(IECClass searchClass, Dictionary<string, string> crystalTables)
		{
		if (crystalTables.ContainsKey(searchClass.Name.ToUpper(System.Globalization.CultureInfo.InvariantCulture)))
		    {
		    return (true);
		    }

		if (searchClass.BaseClasses != null)
		    {
		    foreach (IECClass baseClass in searchClass.BaseClasses)
			{
			if (ClassExistsInCrystalReport(baseClass, crystalTables))
			    {
			    return (true);
			    }
			}
		    }
		return (false);
		}

	    public bool IsRightClickEnabled
		{
		get { return (true); }
		}

	    public String RightClickDisplay
		{
		get { return LocalizedStrings.OpenAsReport; }
		}
		public string FactoryDescription
		{
			get
			{
				return LocalizedStrings.CrystalTemplates;
			}
		}

	    #region private fields, constants
		/// <summary>
		/// Set in GenerateReport and read in ShowReport; it keeps the last report run by this
		/// factory object.
		/// </summary>
		private IECReport m_report;
		private IECClass m_reportTemplateClass = null;
	    #endregion
	    }
	}
