/*
 * Form that hosts generated reports as pages of a closeable tab control. Each page is named after
 * its report, plus " - " and the image key when one is given, so a repeated AddReport selects the
 * existing page instead of adding a duplicate. The form's visibility follows the tab control's,
 * and removing a page disposes the controls it held. The form registers as an event hook and tears
 * down all reports and closes itself when the application shuts down; Dispose unregisters it and
 * tears them down as well.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using Bentley.EC.ReportingServices.Properties;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.EC.Presentation.Image;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;
using Bentley.EC.ReportingServices;

namespace Bentley.EC.ReportingServices.UI
    {
    public class ReportView : Form, IEventHookHandler
        {
        private System.ComponentModel.IContainer components;
        private Bentley.UI.Controls.WinForms.TabControlCloseable tabReports;

        #region Constructors
        public ReportView()
            {
            InitializeComponent();

            // Paired with UnregisterEventHook in Dispose; without it EventCallback never receives
            // the shutdown event.
            EventHookManager.RegisterEventHook (this);
            tabReports.VisibleChanged += new EventHandler (tabReports_VisibilityChanged);
            // Fires when a closeable tab is removed, so each report's controls are disposed as
            // their page goes away.
            tabReports.ControlRemoved += new ControlEventHandler (tabReports_ControlRemoved);
            
            tabReports.ImageList = new ImageList();
            // Drops any pages created from the designer resources, so only pages added through
            // AddReport exist.
            tabReports.TabPages.Clear();

            ECReportServer.Instance.DockReportForm (this);
            }

        #endregion Constructors

        /// <summary>
        /// Limits the events delivered through ApplicationTypes to the application category, the
        /// only one EventCallback handles.
        /// </summary>
        private string[] m_applTypes = new string[]
            {
            RepositoryEvent.APPLICATION
            };

        /// <summary>
        /// A null image is turned into an empty key so naming matches ShowExistingReport. The
        /// existing-page check runs before the null-report check, so a null report still brings an
        /// open page forward. Example: "Pipes" with image "pipe" gives page name "Pipes - pipe".
        /// </summary>
        public void AddReport (Control report, string reportName, string tabImage)
            {
            if (null == tabImage)
                tabImage = string.Empty;

            if (ShowExistingReport (reportName, tabImage))
                return;

            if (null == report)
                return;
            report.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            TabPage newTab = new TabPage (reportName);
            newTab.Controls.Add (report);
            if (string.IsNullOrEmpty (tabImage))
                {
                newTab.Name = reportName;
                }
            else
                {
                // ShowExistingReport matches the same name forms that are set here.
                newTab.Name = reportName + " - " + tabImage;
                }
				
            newTab.ImageIndex = AddImage (tabImage);
            // Sizes the report to the page before it joins the tab control; the anchor then keeps
            // it filling the page on resize.
            report.Size = newTab.Size;
			
            tabReports.TabPages.Add (newTab);

            tabReports.SelectedTab = newTab;
            // Showing the tab control also shows the form through tabReports_VisibilityChanged.
            tabReports.Visible = true;
            }
		
        /// <summary>
        /// Builds the same page name as AddReport and selects the first page matching it. Returns
        /// false when none matches, and changes nothing.
        /// </summary>
        public bool ShowExistingReport (string reportName, string tabImage)
            {
            foreach (TabPage page in tabReports.TabPages)
                {
                if (page.Name == (string.IsNullOrEmpty (tabImage) ? reportName : reportName + " - " + tabImage))
                    {
                    tabReports.Visible = true;
                    tabReports.SelectedTab = page;

                    return true;
                    }
                }

            return false;
            }

        /// <summary>
        /// Disposes every hosted control, then the tab control itself, and sets the field to null,
        /// so a second call does nothing. AddReport, ShowExistingReport and AddImage use tabReports
        /// without a null check, so they must not be called after this.
        /// </summary>
        public void CloseAllReports()
            {
            if (tabReports != null)
                {
                foreach (TabPage tabPage in tabReports.TabPages)
                    {
                    foreach (Control ctrl in tabPage.Controls)
                        {
                        ctrl.Dispose();
                        }

                    tabPage.Controls.Clear();
                    }

                tabReports.TabPages.Clear();
                tabReports.Dispose();
                tabReports = null;
                }
            }

        public string[] ApplicationTypes
            {
            get
                {
                return m_applTypes;
                }
            }

        /// <summary>
        /// Handles only the application shutdown code; it returns true to mark the event handled
        /// and leaves returnCode untouched.
        /// </summary>
        public bool EventCallback (string application, int hookCode, object args, ref int returnCode)
            {
            if (application == RepositoryEvent.APPLICATION)
                {
                if (hookCode == (int)ApplicationEvent.ShutDown)
                    {
                    CloseAllReports();
                    this.Close();
                    return true;
                    }
                }
            return false;
            }

        protected override void Dispose (bool disposing)
            {
            if (disposing)
                {
                EventHookManager.UnregisterEventHook (this);
                }
            if (disposing && (components != null))
                {
                components.Dispose();
                }

            // Runs whether or not disposing is true, after the hook is unregistered.
            CloseAllReports();

            base.Dispose (disposing);
            }
			
        /// <summary>
        /// Fetches a 16x16 image only when a reports connection exists and the key is not yet
        /// cached, and stores it under key.ID. IndexOfKey returns -1 when nothing is stored under
        /// imageKey, which leaves the page without an icon.
        /// </summary>
        private int AddImage (string imageKey)
            {
            if (ECReportServer.Instance.ReportsConnection != null && !tabReports.ImageList.Images.ContainsKey (imageKey))
                {
                ImageKey key = new ImageKey ("ECLiteralImage", imageKey, new System.Drawing.Size (16,16));
                System.Drawing.Image img = ImageServiceFactory.GetService().GetImage(ECReportServer.Instance.ReportsConnection, key, null).Image;
                if (img != null)
                    tabReports.ImageList.Images.Add (key.ID, img);
                }

            return tabReports.ImageList.Images.IndexOfKey (imageKey);
            }

        private void tabReports_VisibilityChanged (object sender, System.EventArgs e)
            {
            // Keeps the form shown exactly while the tab control is, so the form is only visible
            // when reports are showing.
            this.Visible = tabReports.Visible;
            }

        private void tabReports_ControlRemoved (object sender, ControlEventArgs e)
            {
            // Other removed controls are ignored; only tab pages carry report controls to dispose.
            if (e.Control is TabPage)
                {
                TabPage page = e.Control as TabPage;
                foreach (Control ctrl in page.Controls)
                    {
                    ctrl.Dispose();
                    }

                page.Controls.Clear(); 
                }
            }

        private void InitializeComponent()
            {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager (typeof (ReportView));
            this.tabReports = new Bentley.UI.Controls.WinForms.TabControlCloseable();
            this.SuspendLayout();
            //
            // tabReports
            //
            resources.ApplyResources (this.tabReports, "tabReports");
            this.tabReports.DrawMode = System.Windows.Forms.TabDrawMode.OwnerDrawFixed;
            this.tabReports.Name = "tabReports";
            this.tabReports.SelectedIndex = 0;
            //
            // ReportView
            //
            resources.ApplyResources (this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add (this.tabReports);
            this.Name = "ReportView";
            this.ShowIcon = false;
            this.ResumeLayout (false);
            }
        }
    }
