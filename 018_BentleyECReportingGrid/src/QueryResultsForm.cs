/*
 * Shows a GridReport control filling a form that docks through the report server. The form
 * registers as an event hook handler for repository application events, so it closes itself when
 * the close hook fires. Disposing the form unregisters the hook and disposes the grid control.
 */
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Bentley.EC.Persistence.Query;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.EC.ReportingServices.Properties;
using Bentley.EC.ReportingServices;
using Bentley.EC.ReportingServices.UI;

namespace Bentley.EC.Reporting.Grid
{
    public class QueryResultsForm : Form, IEventHookHandler
    {
        private GridReport m_gridReportControl;
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Only events from the repository application are requested from the hook manager.
        /// </summary>
        string[] m_applTypes = new string[] { RepositoryEvent.APPLICATION };

        public QueryResultsForm(Bentley.ECSystem.Repository.RepositoryConnection dataConnection, Bentley.ECSystem.Repository.RepositoryConnection reportsConnection, Bentley.EC.Persistence.Query.ECQuery query)
        {
            InitializeComponent();

            // Registered in the constructor and unregistered in Dispose, so each form is a hook
            // handler only for its own lifetime.
            EventHookManager.RegisterEventHook(this);

            m_gridReportControl = new GridReport(dataConnection, reportsConnection, query);
            
            m_gridReportControl.Anchor = ((AnchorStyles)(((AnchorStyles.Top | AnchorStyles.Bottom)
                        | AnchorStyles.Left)
                        | AnchorStyles.Right));
            m_gridReportControl.Dock = DockStyle.Fill;
            Controls.Add(m_gridReportControl);

            // Docking is done by the report server after the grid control has been added.
            ECReportServer.Instance.DockReportForm(this);
        }

        public GridReport ContainedReport
        {
            get { return m_gridReportControl; }
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The hook is removed only on an explicit dispose, not during finalization.
                EventHookManager.UnregisterEventHook(this);
            }

            if (disposing && (components != null))
            {
                components.Dispose();
            }

            // The grid control is disposed and cleared so that a second Dispose call does not
            // dispose it again.
            if (m_gridReportControl != null)
            {
                m_gridReportControl.Dispose();
                m_gridReportControl = null;
            }

            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(QueryResultsForm));
            this.SuspendLayout();
            // 
            // QueryResultsForm
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "QueryResultsForm";
            this.ShowIcon = false;
            this.ResumeLayout(false);
        }

        #region IEventHookHandler Members

        public string[] ApplicationTypes
        {
            get { return m_applTypes; }
        }

        public bool EventCallback(string application, int hookCode, object args, ref int returnCode)
        {
            if (application == RepositoryEvent.APPLICATION)
            {
                // Returning true reports that the close hook was handled; every other hook code or
                // application returns false.
                if (hookCode == (int)EventHookPoints.CloseECPlus)
                {
                    this.Close();
                    return true;
                }
            }
            return false;
        }

        #endregion
    }
}
