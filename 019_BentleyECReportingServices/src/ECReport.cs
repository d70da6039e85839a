using Bentley.ECObjects.Instance;
using Bentley.EC.Persistence.Query;
using System.Collections.Generic;
using System.Windows.Forms;
using Bentley.UI;
using Bentley.UI.Controls.WinForms;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;
using System.Collections.Specialized;
using Bentley.ECObjects.Schema;
using System;

namespace Bentley.EC.ReportingServices
{
    /// <summary>
    /// Represent an Report which stored in the DB.
    /// One report can relates many different report templates.
    /// </summary>
    public class ECReport : IECReport
    {        
        private IECInstance m_reportInstance;
        private ECQuery m_ecQuery;
        private IList<IECReportTemplate> m_supportedTemplates;
        IECReportTemplate m_defaultTemplate;
        IECReportCategory m_category;
        StringCollection m_relatedClassesName = null;
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="inst"></param>
        public ECReport(IECInstance inst)
        {
            // Edits to the stored instance are pushed back to the server and refresh the current
            // presentation form through this handler.
            m_reportInstance = inst;            
            m_reportInstance.ECPropertyValueChanged += new ECPropertyValueChangedHandler(ECReport_ECPropertyValueChanged);
        }

        /// <summary>
        /// Gets the instance associated with the Report.
        /// </summary>
        public IECInstance Instance
        {
            get { return m_reportInstance; }
        }

        /// <summary>
        /// Gets the Name of the Report
        /// </summary>
        public string Name
        {
            get
            {
                // A missing or null NAME property yields an empty string rather than null.
                return getECPropertyValueString(m_reportInstance, "NAME", string.Empty);
            }
        }

        /// <summary>
        /// Gets the Display Label of the Report
        /// </summary>
        public string DisplayLabel
        {
            get
            {
                return getECPropertyValueString(m_reportInstance, "DISPLAY_LABEL", string.Empty);
            }
        }

        /// <summary>
        /// Gets the Description of the Report
        /// </summary>
        public string Description
        {
            get
            {
                return getECPropertyValueString(m_reportInstance, "DESCRIPTION", string.Empty);
            }
        }

        /// <summary>
        /// Returns null when the instance or property name is null, but defaultValue when the
        /// property is missing or holds a null value.
        /// </summary>
        private string getECPropertyValueString(IECInstance ecInstance, string propertyName, string defaultValue)
        {
            if ((null == ecInstance) || (null == propertyName))
                return null;
            IECPropertyValue ecProperty = ecInstance.FindPropertyValue(propertyName, true, false, false);
            if ((null == ecProperty) || (ecProperty.IsNull))
                return defaultValue;
            return ecProperty.StringValue;
        }

        /// <summary>
        /// Gets the ECQuery Definition of the Report
        /// </summary>
        public ECQuery Query
        {
            get
            {
                // The query is parsed once and cached. If parsing fails, the field stays null, so
                // each later access parses again and shows the error box again.
                if (null == m_ecQuery)
                {
                    string queryDefinition =
                        m_reportInstance["ECQUERY_DEFINITION"].StringValue;
                    string errorMessage;
                    m_ecQuery = XMLQueryReader.ReadQuery(queryDefinition, out errorMessage);
                    if (m_ecQuery == null)
                    {
                        RightToLeftAwareMessageBox.Show(errorMessage, LocalizedStrings.InvalidQueryCaption,
                            MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                }
                return m_ecQuery;
            }
        }        

        /// <summary>
        /// Gets the templates which relate to the Report.
        /// A report may supports many different report templates.
        /// </summary>
        public IList<IECReportTemplate> SupportedTemplates
        {
            get
            {
                // Created on first access, so callers always get a list they can add to.
                if (null == m_supportedTemplates)
                {
                    m_supportedTemplates = new List<IECReportTemplate>();
                }
                return m_supportedTemplates;
            }
        }

        /// <summary>
        /// Get or set the default template which will apply first
        /// when the Report be clicked.
        /// </summary>
        public IECReportTemplate DefaultTemplate
        {
            get { return m_defaultTemplate; }
            set { m_defaultTemplate = value; }
        }
        /// <summary>
        /// The Category which this report belongs to
        /// </summary>
        public IECReportCategory Category
        {
            get { return m_category; }
            set { m_category = value; }
        }

        private void ECReport_ECPropertyValueChanged(object sender, ECPropertyValueChangedEventArgs args)
        {
            // The report is saved first and the form is refreshed afterwards.
            // CurrentECReportPresentationForm must be set by then.
            ECReportServer.Instance.UpdateReport(this);
            Bentley.EC.ReportingServices.UI.ECReportUI.CurrentECReportPresentationForm.Refresh();
        }

        /// <summary>
        /// Set the templates which relate to the Report.
        /// </summary>
        /// <param name="supportedTemplates">All templates which support by the Report.</param>
        public void SetSupportedTemplates(IList<IECReportTemplate> supportedTemplates)
        {
            // Templates are appended, not replaced, so calling this twice keeps both sets,
            // including any duplicates.
            if (null == m_supportedTemplates)
            {
                m_supportedTemplates = new List<IECReportTemplate>();
            }

            foreach (IECReportTemplate supportedTemplate in supportedTemplates)
            {
                m_supportedTemplates.Add(supportedTemplate);
            }

        }

        /// <summary>
        /// for each classes set, create neighbouring class names
        /// </summary>
        private void createRelationshipClassList()
        {
            // Rebuilt from the query's related-instance selections. When Query is null after a
            // failed parse, the list is left empty.
            m_relatedClassesName.Clear();

            ECQuery query = Query;
            if (null == query)
                return;
            IList<RelatedInstanceSelectCriteria> reportRelationshipInstancesList = query.SelectClause.SelectedRelatedInstances;
            foreach (RelatedInstanceSelectCriteria relatedInstance in reportRelationshipInstancesList)
            {
                m_relatedClassesName.Add(relatedInstance.RelatedClassSpecifier.RelationshipClass.Name);
            }
        }
        /// <summary>
        /// Study on the relationship class of report definition
        /// if not in the definition, igonr this report
        /// </summary>
        public void GetRelatedInstances(IECInstance inst,bool getAllRelatedInstances , out IECRelationshipInstanceCollection relationInstCol, out IList<IECInstance> relatedInstances)
        {
            // The relationship class names are computed once, on the first call, and reused
            // afterwards, even if the query changes.
            if (null == m_relatedClassesName)
            {
                m_relatedClassesName = new StringCollection();
                createRelationshipClassList();
            }

            //  Retrieve all relationship related to the current instance
            relationInstCol = inst.GetRelationshipInstances();
            relatedInstances = new List<IECInstance>();
            
            foreach (IECRelationshipInstance ecRelationshipInstance in relationInstCol)
            {
                IECRelationshipClass aRelationshipClass = ecRelationshipInstance.ClassDefinition as IECRelationshipClass;
                
                //  Consider only those relationship instances that have relationship classes
                //  that match the relationship class of the classes set included in the report definition
                if ((getAllRelatedInstances) || (m_relatedClassesName.Contains(aRelationshipClass.Name)))
                {
                    // Follows the strength direction: Forward takes the target and Backward takes
                    // the source. Any other direction adds nothing, and missing ends are skipped.
                    if (RelatedInstanceDirection.Forward == aRelationshipClass.StrengthDirection)
                    {
                        if (null != ecRelationshipInstance.Target)
                        {
                            relatedInstances.Add(ecRelationshipInstance.Target);
                        }
                    }
                    else if (RelatedInstanceDirection.Backward == aRelationshipClass.StrengthDirection)
                    {
                        if (null != ecRelationshipInstance.Source)
                        {
                            relatedInstances.Add(ecRelationshipInstance.Source);
                        }
                    }
                }
            }
        }
    }
}
