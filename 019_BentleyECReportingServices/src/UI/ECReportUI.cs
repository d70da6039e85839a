using System;
using System.Windows.Forms;
using Bentley.EC.Controls;
using Bentley.EC.Persistence.Query;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Image;
using Bentley.EC.ReportingServices.ECReportPro.Reports;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECSystem;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Tasks;
using Bentley.EC.Plugin;
using Bentley.EC.Persistence;


#region Doxygen comment
/// <summary>
/// 
/// \addtogroup ReportServices Reporting Services Classes
///  \ingroup ReportingServices
/// @{
///    Reporting Services provides the ability to access, view, author and manage Microsoft Reporting Services (MSRS) Reports in ProjectWise. 
///    This section assumes familiarity with the DataAccess, PresentationServices and BusinessObjectsBuilder managed wrapper libraries. In addition,
///    you must be familiar with how you obtain an ECSession, RepositoryConnection and how Business Object Builder (BOB) performs the O/R 
///    mapping needed to persist the underlying ECReport.
/// @}
/// </summary>
#endregion

namespace Bentley.EC.ReportingServices.UI
    {
    /// <summary>
    /// Provides managed wrapper functions to the underlying Presentation Services, for ECReports.
    /// </summary>
    /// This class is a static class and there are no policies to define to apply to the functions. 
    /// @ingroup ReportServices
    /// @{
    public sealed class ECReportUI
        {
        static object m_lastSelectedObject = null;
        static IECReportCategory m_lastSelectedCategory = null;
        static IECReport m_lastSelectedReport = null;
        static ECReportPresentationForm m_ecReportPresentationForm = null;
        static ReportView m_reportView = null;

        /// <summary>
        /// Private constructor for static class
        /// </summary>
        ECReportUI()
            {
            }


        /// <summary>
        ///Create the content page for the ECReport plug in's presentation services page. This page holds both nav and content control.
        /// </summary>
        /// <param name="dataConnection">A RepositoryConnection object from the DataAccess managed wrapper class.</param>
        /// <param name="disableExport">Whether report export is disabled.</param>
        /// <returns>The created form.</returns>
        public static System.Windows.Forms.Form ECReportPresentationForm(RepositoryConnection dataConnection, bool disableExport)
            {
            // Each call replaces the stored form. An earlier form is neither closed nor tracked
            // after this.
            m_ecReportPresentationForm = new ECReportPresentationForm(dataConnection, disableExport);
            return m_ecReportPresentationForm;
            }

        /// <summary>
        /// Updates the current connection and qualifications
        /// </summary>
        /// <param name="dataConnection">A RepositoryConnection object from the DataAccess managed wrapper class.</param>
        /// <param name="disableExport">Whether report export is disabled.</param>
        public static void UpdateConnection(RepositoryConnection dataConnection, bool disableExport)
            {
            // Only the shared server is updated. An already created form keeps the session it was
            // built with, while its toolbar commands and report generation read
            // ECReportServer.Instance when they run.
            ECReportServer.Instance.Connection = dataConnection;
            ECReportServer.Instance.DisableExport = disableExport;
            }

        /// <summary>
        /// Modal dialog for editing the report. The Reporting Services must be installed.
        /// </summary>
        /// <param name="report">The ECReport to edit.</param>
        /// <param name="captionTitle">Caption title for the view/edit form.</param>
        /// <returns>The edited ECReport.</returns>
        public static IECReport ShowEditReportForm(IECReport report, string captionTitle)
            {
            EditReportForm reportEditor = new EditReportForm(report, captionTitle);

            // The caller receives whatever EditReport returns, which need not be the instance
            // passed in.
            report = reportEditor.EditReport();

            return report;
            }

        /// <summary>
        /// Modal dialog for editing a category. The Report Manager must be installed
        /// </summary>
        /// <param name="category">The category to edit</param>
        /// <param name="captionTitle">Caption title for the view/edit form</param>
        /// <returns>The edited category.</returns>
        public static IECReportCategory ShowEditReportCategoryForm(IECReportCategory category, string captionTitle)
            {
            EditCategoryForm reportEditor = new EditCategoryForm(category, captionTitle);

            // The caller receives whatever EditCategory returns, which need not be the instance
            // passed in.
            category = reportEditor.EditCategory();

            return category;
            }
        #region Properties
        /// <summary>
        /// The last selected category.
        /// </summary>
        public static IECReportCategory LastSelectedCategory
            {
            get { return m_lastSelectedCategory; }
            // The setter is internal, so only this assembly updates the selection, in practice
            // from the form's event callback.
            internal set
                {
                m_lastSelectedCategory = value;
                }
            }

        /// <summary>
        /// The last selected report.
        /// </summary>
        public static IECReport LastSelectedReport
            {
            get { return m_lastSelectedReport; }
            internal set
                {
                m_lastSelectedReport = value;
                }
            }

        /// <summary>
        /// The last selected object.
        /// </summary>
        public static object LastSelectedObject
            {
            get { return m_lastSelectedObject; }
            internal set
                {
                m_lastSelectedObject = value;
                }
            }

        /// <summary>
        /// Gets the presentation object.
        /// </summary>
        public static ECReportPresentationForm CurrentECReportPresentationForm
            {
            get { return m_ecReportPresentationForm; }
            }

        /// <summary>
        /// Shows the report view, creating it if needed, and adds the given report as a tab.
        /// </summary>
        public static void AddReportTab(Control report, string reportName, string tabImage)
            {
            // A single report view is reused for every tab while it stays open.
            if (null == m_reportView)
                {
                m_reportView = new ReportView();
                // Clearing the field on close makes the next call build a new view, since a closed
                // form cannot be shown again.
                m_reportView.FormClosed += new FormClosedEventHandler(m_reportView_FormClosed);
                }
            m_reportView.Show();
            m_reportView.AddReport(report, reportName, tabImage);
            }

        static void m_reportView_FormClosed(object sender, FormClosedEventArgs e)
            {
            m_reportView = null;
            }

        /// <summary>
        /// Brings an already opened report tab to the front, if the report view is open.
        /// </summary>
        public static bool ShowExistingReport(string reportName, string tabImage)
            {
            if (null != m_reportView)
                {
                return m_reportView.ShowExistingReport(reportName, tabImage);
                }
            // False when no report view is open.
            return false;
            }
        #endregion
        }
    }
    /// @}
