/*
 * Shows a CrystalReport control filling a form and lets repository events close that form. The
 * constructor registers the form as an event hook first. It then builds the report control, which
 * runs the data population, adds it, and finally passes the form to ECReportServer for docking.
 * EventCallback closes the form for one specific hook code. Dispose unregisters the hook and
 * releases the contained control.
 */
using System.Windows.Forms;
using Bentley.EC.Persistence;
using Bentley.EC.ReportingServices;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Reporting.CrystalReports
{   
    /// <summary>
    /// Class used to display crystal reports
    /// </summary>
    public partial class CrystalReportForm : Form, IEventHookHandler
        {
        CrystalReport m_crystalReportControl;
        /// <summary>
        /// ApplicationTypes returns this array, so the handler is registered only for the
        /// repository application.
        /// </summary>
        private string[] m_applTypes = { RepositoryEvent.APPLICATION };


        /// <summary>
        /// Construct a crystal report form
        /// </summary>
        public CrystalReportForm (IECReport report, string templatePath, QueryResults results)
            {
            InitializeComponent ();
            EventHookManager.RegisterEventHook (this);
            m_crystalReportControl = new CrystalReport (report, templatePath, results);
            m_crystalReportControl.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_crystalReportControl.Dock = DockStyle.Fill;
            Controls.Add (m_crystalReportControl);
            // Docking happens last, after the report control has been built and added.
            ECReportServer.Instance.DockReportForm (this);
            }

        /// <summary>
        /// Returns the contained report.
        /// </summary>
        public CrystalReport ContainedReport
            {
            get { return this.m_crystalReportControl; }
            }

        #region IEventHookHandler Members

        public string[] ApplicationTypes
            {
            get
                {
                return m_applTypes;
                }
            }

        public bool EventCallback (string application, int hookCode, object args, ref int returnCode)
            {
            // The form closes only when the repository application raises hook code 4. It then
            // returns true. Any other event returns false, and returnCode is never changed.
            if((application == RepositoryEvent.APPLICATION) && (hookCode == 4))
                {
                Close ();
                return true;
                }
            return false;
            }

        #endregion

        #region cleanup methods
        protected override void Dispose (bool disposing)
            {
            if (disposing)
                {
                EventHookManager.UnregisterEventHook (this);
                }
            if (disposing && (components != null))
                {
                components.Dispose ();
                }
            // The control is set to null after disposal so that a repeated Dispose call skips it.
            if (null != m_crystalReportControl)
                {
                m_crystalReportControl.Dispose ();
                m_crystalReportControl = null;
                }
            base.Dispose (disposing);
            }

        #endregion
        }
    }
