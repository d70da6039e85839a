/*
 * Displays a report's query results in an embedded Crystal Reports viewer. The constructor builds
 * the data through populateReport and then binds it to the viewer. populateReport loads the
 * template into a ReportDocument on its first call only. It then combines the results, each
 * result's relationship instances and its related instances into one list, converts that list to a
 * DataSet and sets it as the document's data source. The viewer's refresh button re-runs the query
 * through ECReportServer and rebuilds the data in the same document. The list is rebuilt on every
 * population and is what IsDataPresent checks; Dispose closes and releases the document.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Windows.Forms;
using Bentley.EC.Persistence;
using Bentley.EC.ReportingServices;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;

namespace Bentley.EC.Reporting.CrystalReports
    {
    /// <summary>
    /// User control class to display an crystal report.
    /// </summary>
    public partial class CrystalReport : UserControl
        {
        #region private members

        ReportDocument rpt = null;
        IECReport m_report;
        string m_templatePath = string.Empty;
        IList<IECInstance> m_ecInstanceList;
        #endregion

        #region public methods

        /// <summary>
        /// Create a crystal report based on parameters
        /// </summary>
        public CrystalReport (IECReport report, string templatePath, QueryResults results)
            {
            InitializeComponent ();
            m_report = report;
            m_templatePath = templatePath;
            // This must run before ReportSource is assigned, because rpt stays null until
            // populateReport creates and loads it.
            populateReport (results);

            reportViewer.ReportSource = rpt;
            reportViewer.ShowGroupTreeButton = false;
            reportViewer.ShowGotoPageButton = false;
            // The print and export buttons both follow the single DisableExport setting, so
            // setting it hides both.
            reportViewer.ShowPrintButton = !ECReportServer.Instance.DisableExport;
            reportViewer.ShowExportButton = !ECReportServer.Instance.DisableExport;
            reportViewer.ReportRefresh += new RefreshEventHandler (refreshReport);

            // Runs after the viewer is configured and only touches the viewer's child controls
            // present at this point.
            HideTabs (reportViewer);
            }

        /// <summary>
        /// Returns whether Report Data is present. If false then report should not be displayed.
        /// </summary>
        public bool IsDataPresent ()
            {
            // True only when the last population added at least one instance. Each query result
            // adds at least itself, so an empty result set gives false.
            if ((null != m_ecInstanceList) && (m_ecInstanceList.Count > 0))
                return true;
            else
                return false;
            }

        #endregion

        #region event handling methods

        private void refreshReport (object sender, ViewerEventArgs v)
            {
            // The query results are disposed as soon as populateReport returns.
            using (QueryResults results = ECReportServer.Instance.GetQueryResults (m_report, null))
                {
                populateReport (results);
                }
            // ReportSource is assigned again so the viewer shows the rebuilt data.
            reportViewer.ReportSource = this.rpt;
            }

        #endregion

        #region private methods

        private void populateReport (QueryResults results)
            {
            // The template file is loaded only once; every later refresh reuses the same document
            // and only replaces its data source.
            if (null == rpt)
                {
                rpt = new ReportDocument ();
                rpt.Load (m_templatePath);
                }

            //Populate crystal report with result set
            m_ecInstanceList = new List<IECInstance>();

            // For each result, its relationship instances are added first, then its related
            // instances, then the result itself. For example, a result with 2 relationships and 2
            // related instances adds 5 entries, with the result last.
            foreach (IECInstance instance in results.ElementsInAllPages)
                {
                IECRelationshipInstanceCollection relationshipInstanceCollection = null;
                IList<IECInstance> relatedInstances = null;
                m_report.GetRelatedInstances (instance, false, out relationshipInstanceCollection, out relatedInstances);

                foreach (IECRelationshipInstance relationshipInstance in relationshipInstanceCollection)
                    {
                    m_ecInstanceList.Add(relationshipInstance);
                    }

                foreach (IECInstance relatedInstance in relatedInstances)
                    {
                    m_ecInstanceList.Add(relatedInstance);
                    }

                m_ecInstanceList.Add (instance);
                }

            // When no DataSet is returned, SetDataSource is skipped and the document keeps
            // whatever data source it had before.
            DataSet ds = CrystalReportDataServices.Instance.GetAllAsDataSet(m_ecInstanceList, rpt);
            if(null != ds)
                rpt.SetDataSource(ds);
            }

        /// <summary>
        /// Hide toolbar tabs of report component
        /// </summary>
        private static void HideTabs (CrystalReportViewer viewer)
            {
            PageView pageView;
            System.Windows.Forms.TabControl ctrl;
            // Only the viewer's direct children are checked. For each PageView, its first child is
            // cast to a TabControl, and that cast throws if the child is another control type.
            foreach (System.Windows.Forms.Control contctrl in viewer.Controls)
                {
                if ((pageView = contctrl as PageView) != null)
                    {
                    //Get the inner tabControl
                    ctrl = (System.Windows.Forms.TabControl) pageView.Controls[0];

                    //Hide the tab headers
                    ctrl.ItemSize = new System.Drawing.Size (0, 1);
                    // A fixed 0 by 1 item size drawn as buttons leaves no visible tab headers.
                    ctrl.SizeMode = System.Windows.Forms.TabSizeMode.Fixed;
                    ctrl.Appearance = System.Windows.Forms.TabAppearance.Buttons;
                    }
                }
            }

        #endregion

        #region cleanup methods
        protected override void Dispose (bool disposing)
            {
            if (disposing && (components != null))
                {
                components.Dispose ();
                }
            base.Dispose (disposing);
            // The report document is closed and released after the base disposal, only when
            // disposing. It is set to null so a second call skips it.
            if (disposing && (rpt != null))
                {
                rpt.Close ();
                rpt.Dispose ();
                rpt = null;
                }
            }
        #endregion
        }
    }
