using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.IO;

using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.EC.Controls;
using Bentley.ECSystem;
using Bentley.ECSystem.Session;
using Bentley.ECSystem.Extensibility;
using Bentley.EC.AbstractUI;
using Bentley.EC.Presentation;
using Bentley.EC.Presentation.Filtering;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.Image;
using Bentley.EC.Presentation.View;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Repository;

using Bentley.UI.Threading;
using Bentley.UI.Controls.WinForms;
using Bentley.UI.Controls;
using Bentley.UI.Windows.Forms;
using Bentley.Exceptions;
using Bentley.Collections;
using Bentley.Collections.Generic;
using Bentley.Logging.Common;
using Bentley.ECSystem.Tasks;
using Bentley.EC.Plugin;


#region Doxygen Comment
/// <summary>
/// 
///  \addtogroup ReportingServices Reporting Services
///  \ingroup PlatformGroup
/// 
///   Reporting Services provides the ability to access, view, author and manage Microsoft Reporting Services (MSRS) reports in ProjectWise through the ECReport technology. 
///   This section assumes familiarity with the PresentationServices and BusinessObjectsBuilder managed wrapper libraries. In addition, you must be familiar with how you
///   obtain an ECSession, RepositoryConnection and how Business Object Builder (BOB) performs the O/R mapping needed to persist the underlying ECReport. 
///  
/// </summary>
#endregion

namespace Bentley.EC.ReportingServices.UI
    {
    /// <summary>
    /// Form that create the navigation and content control for ECReport Presentation Services
    /// </summary>
    public class ECReportPresentationForm : System.Windows.Forms.Form, IEventHookHandler
        {
        /// <summary>
        /// The number is not referenced anywhere in this class; the HelpRequested handler below has
        /// an empty body.
        /// </summary>
        const int helpTopicId = 1023;

        private ECSession m_session = null;
        private NavigationControl m_navControl = null;
        /// <summary>
        /// A plain object used only for its identity. The navigation control and the content
        /// control both receive this same instance as EventHub, which links them, so it must not be
        /// swapped out after they are created.
        /// </summary>
        private object m_eventHub = new object();
        /// <summary>
        /// Only events of the APPLICATION type are delivered to EventCallback.
        /// </summary>
        private string[] m_applTypes = new string[] { AUIEvent.APPLICATION };        
        private List<ToolStrip> m_toolStripList = null;

        #region existing generated code
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ContextMenuStrip contextMenuCategory;
        private System.Windows.Forms.ContextMenuStrip contextMenuReport;
        private System.Windows.Forms.ToolStrip toolStripMain;
        private System.Windows.Forms.SplitContainer splitContainerReportsUI;
        #endregion

        internal ECReportPresentationForm(RepositoryConnection dataConnection, bool disableExport)
            {
            // This must run first because toolStripMain and splitContainerReportsUI are created
            // here and are used by everything below.
            InitializeComponent();
            this.toolStripMain.Text = LocalizedStrings.toolStripMain;
            this.Text = LocalizedStrings.Reports;
            // The list has to exist before populateNavigationControl, which calls
            // RefreshToolBarItems, and that method appends to it.
            m_toolStripList = new List<ToolStrip>();
            ECReportServer server = new ECReportServer(dataConnection);
            server.DisableExport = disableExport;
            // The navigation setup receives the connection as held by the server object, not the
            // dataConnection argument.
            populateNavigationControl(server.Connection);
            this.HelpRequested += new HelpEventHandler(onHelpRequested);
            }

        /// <summary>
        /// Property to return the nav control
        /// </summary>
        public NavigationControl CurrentNavigationControl
            {
            get
                {
                return m_navControl;
                }
            }

        /// <summary>
        /// Set up the navigation control
        /// </summary>
        /// <param name="dataConnection"></param>
        void populateNavigationControl(RepositoryConnection dataConnection)
            {
            //Create the nav control and stick it in the panel
            EventHookManager.RegisterEventHook(this);
            m_navControl = new NavigationControl();

            //Restrict the navigation to the reporting services provider
            ProviderFilter providerFilter = new ProviderFilter(true, new string[] { "Bentley.EC.ReportingServices" });

            if (null != providerFilter)
                {
                // The tree is limited to the "Bentley.EC.ReportingServices" provider. The filter
                // and the connection service both go into ExtendedParameters before Session is set
                // and Refresh is called.
                NamedValueAccessor<ProviderFilter, ProviderFilter>.SetIn(m_navControl.ExtendedParameters, providerFilter);
                }
            //Adding RepositoryConnectionService from the connection providers

            RepositoryConnectionProvider reportProvider = new ECReportConnectionProvider();
            List<RepositoryConnectionProvider> connectionProviders = new List<RepositoryConnectionProvider>();
            connectionProviders.Add(reportProvider);
            // This is a private service built from the report connection provider alone, so the
            // tree resolves connections through that provider only.
            RepositoryConnectionService repService = RepositoryConnectionServiceFactory.GetPrivateService(connectionProviders);
            m_navControl.ExtendedParameters.Add("RepositoryConnectionService", repService);

            //Properties
            m_navControl.HideRootNodes = true;
            // The session is kept in m_session so RefreshToolBarItems below can use it.
            m_session = dataConnection.Session;
            m_navControl.Session = m_session;
            m_navControl.Refresh();
            m_navControl.Dock = DockStyle.Fill;
            m_navControl.EventHub = m_eventHub;
            // The control's own double-click activation is turned off; double-clicks are handled
            // by treeView_DoubleClick, which is hooked up in registerNavTreeControlHandler.
            m_navControl.ActivateOnDoubleClick = false;
            splitContainerReportsUI.Panel1.Controls.Add(m_navControl);
            // Index 0 is the top of the z-order. A Fill-docked control there is laid out last and
            // takes whatever space the other docked children of Panel1 leave.
            splitContainerReportsUI.Panel1.Controls.SetChildIndex(m_navControl, 0);

            // Passing null makes RefreshToolBarItems create its own extended parameters.
            RefreshToolBarItems(m_session, null);
            // This must come after the navigation control has been created and refreshed, because
            // it searches that control's child controls. If no tree view is found, double-clicking
            // does nothing.
            registerNavTreeControlHandler();

            //Now create the content control UI
            ContentControl contentControl = new ContentControl();
            contentControl.HideRootNodes = true;
            contentControl.Session = dataConnection.Session;
            // The content control shares the navigation control's event hub, which ties the two
            // panes together.
            contentControl.EventHub = m_eventHub;
            splitContainerReportsUI.Panel2.Controls.Add(contentControl);
            contentControl.Dock = DockStyle.Fill;
            contentControl.Visible = true;
            contentControl.Refresh();
            }

        private void registerNavTreeControlHandler()
            {
            //Find the NavigationTreeView control
            TreeView navTreeView = null;
            for (int i = 0; i < m_navControl.Controls.Count; i++)
                {
                // The match is on the exact full type name, and only the first match is used. The
                // control found must derive from TreeView, otherwise the cast below throws
                // InvalidCastException.
                if (m_navControl.Controls[i].GetType().ToString() == "Bentley.EC.Controls.NavigationTreeView")
                    {
                    navTreeView = (TreeView)m_navControl.Controls[i];
                    break;
                    }
                }
            if (null != navTreeView)
                {
                //Register the DoubleClick event handler
                navTreeView.DoubleClick += new EventHandler(treeView_DoubleClick);
                }
            }

        #region IEventHookHandler interface properties and methods
        /// <summary>
        /// Get the application types that this event hook handler is associated with.
        /// Only the events of the application types of the event hook handler will
        /// be sent to this event hook handler.
        /// </summary>
        public string[] ApplicationTypes
            {
            get
                {
                return m_applTypes;
                }
            }

        /// <summary>
        /// This method will be invoked when there is an event sent to the application.
        /// </summary>
        /// <param name="application">
        /// The application type of the event.
        /// </param>
        /// <param name="hookCode">
        /// The hook code of the event.
        /// </param>
        /// <param name="args">
        /// The event arguments of the event.
        /// </param>
        /// <param name="returnCode">
        /// The return code that the call back sends back to the application.
        /// </param>
        /// <returns>
        /// true to indicate that the event is handled, applications
        /// will not invoke other event call back, if any; otherwise, false.
        /// </returns>
        public bool EventCallback(string application, int hookCode, object args, ref int returnCode)
            {
            // Only KeySelectedEvent is examined; every other event falls through to return false.
            if (args is KeySelectedEvent)
                {
                KeySelectedEvent selEvent = (KeySelectedEvent)args;
                NavNode navNode = selEvent.DisplayItem as NavNode;
                
                // Save the selected report or category so that it can be accessed by the context menu at a later point
                if (null != navNode && navNode.ExtendedData.ContainsKey("ECInstanceObject"))
                    {
                    // Check report first...
                    IECReport report = navNode.ExtendedData["ECInstanceObject"] as IECReport;
                    if (null != report)
                        {
                        ECReportUI.LastSelectedReport = report;
                        ECReportUI.LastSelectedObject = ECReportUI.LastSelectedReport;
                        return false;
                        }
                    // ... then category
                    IECReportCategory category = navNode.ExtendedData["ECInstanceObject"] as IECReportCategory;
                    if (null != category)
                        {
                        ECReportUI.LastSelectedCategory = category;
                        ECReportUI.LastSelectedObject = ECReportUI.LastSelectedCategory;
                        return false;
                        }
                    }
                }
            
            // Always false, so the event is never consumed and other hooks still receive it.
            return false;
            }

        /// <summary>
        /// Walks the tool bar providers and adds the items to the toolstrip
        /// </summary>
        /// <param name="session"></param>
        /// <param name="extendedParameters"></param>
        void RefreshToolBarItems(ECSession session, Bentley.Collections.IExtendedParameters extendedParameters)
            {
            // SuspendLayout comes before the try, so the finally block resumes layout on every
            // path, including both early returns.
            toolStripMain.SuspendLayout();
            try
                {
                if (null == session)
                    return;
                // Icons are requested at 32x32. toolStripMain uses ImageScalingSize 24x24, so with
                // the default item scaling they are shown at 24x24.
                System.Drawing.Size imageSize = new System.Drawing.Size(32, 32);

                IECToolBarProvider[] toolBarProviders = (IECToolBarProvider[])ExtensionDirectory.GetSharedImplementationsOf(typeof(IECToolBarProvider));
                foreach (IECToolBarProvider toolBarProvider in toolBarProviders)
                    {
                    // This is an exact type match; subclasses of ECReportsContextMenuProvider are
                    // skipped.
                    if (toolBarProvider.GetType() == typeof(ECReportsContextMenuProvider))
                        {
                        ToolStrip tempStrip = new ToolStrip();
                        tempStrip.Dock = DockStyle.None;
                        // The x position follows the current main strip width, so a 400-pixel-wide
                        // strip gives x = 403, y = 27.
                        tempStrip.Location = new System.Drawing.Point(toolStripMain.Width + 3, 27);

                        bool addSeparator = false;
                        // When the caller passes a collection, the plugin id key is added to that
                        // same collection. When the caller passes null, a new one is created
                        // locally.
                        if (extendedParameters == null)
                            extendedParameters = ExtendedParameters.Create();
                        // The key is only added if it is absent, so a plugin id supplied by the
                        // caller takes precedence.
                        if (!extendedParameters.ContainsKey("ECREPORT_PLUGINID_KEY"))
                            {
                            extendedParameters.Add("ECREPORT_PLUGINID_KEY", "Bentley.EC.ReportingServices");
                            }
                        AUICommandItemList[] commandItemLists = toolBarProvider.GetToolBars(session, extendedParameters);
                        // This return happens inside the try, so layout is still resumed, but any
                        // remaining providers are not processed.
                        if (null == commandItemLists)
                            return;

                        foreach (AUICommandItemList commandItemList in commandItemLists)
                            {
                            // Separators go between command lists, never before the first; three
                            // lists give two separators in tempStrip.
                            if (addSeparator)
                                {
                                ToolStripSeparator toolStripSeparator = new ToolStripSeparator();
                                tempStrip.Items.Add(toolStripSeparator);
                                }
                            addSeparator = true;
                            foreach (AUICommandItem commandItem in commandItemList)
                                {
                                // The comparison is exact and case-sensitive. An item labelled
                                // "Separator" becomes a separator in toolStripMain and gets no
                                // button or command.
                                if (commandItem.Label == "Separator")
                                    {
                                    toolStripMain.Items.Add(new ToolStripSeparator());
                                    }
                                else
                                    {
                                    ToolBarButton attachmentButton = new ToolBarButton(commandItem);
                                    // With no ImageID, or when the image service returns null, the
                                    // button is added without an image.
                                    if (!string.IsNullOrEmpty(commandItem.ImageID))
                                        {
                                        ECImage tbIcon = Bentley.EC.Presentation.Image.ImageServiceFactory.GetService().GetImage(ECReportServer.Instance.ReportsConnection, new ImageKey(commandItem.ImageID, imageSize), null);
                                        if (null != tbIcon)
                                            {
                                            attachmentButton.Image = tbIcon.Image;
                                            }
                                        }
                                    // OnButtonClick casts its sender to ToolBarButton, so this
                                    // handler must only be attached to ToolBarButton items.
                                    attachmentButton.Click += new EventHandler(this.OnButtonClick);
                                    attachmentButton.DisplayStyle = ToolStripItemDisplayStyle.Image;
                                    toolStripMain.Items.Add(attachmentButton);
                                    }
                                }
                            }
                        // Only temporary strips that received items are kept.
                        if (tempStrip.Items.Count > 0)
                            m_toolStripList.Add(tempStrip);
                        }
                    }
                }
            finally
                {
                toolStripMain.ResumeLayout(false);
                // ResumeLayout(false) followed by PerformLayout gives a single layout pass after
                // all items are added.
                toolStripMain.PerformLayout();
                }
            }
        #endregion

        /// <summary>
        /// Overrides for the refresh to refresh the nav control
        /// </summary>
        public override void Refresh()
            {
            base.Refresh();
            m_navControl.Refresh(true);
            }

        /// <summary>
        /// Address the help levels
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="hlpevent"></param>
        void onHelpRequested(object sender, HelpEventArgs hlpevent)
            {
            }

        void OnButtonClick(object sender, EventArgs e)
            {
            AUICommandExecutor commandExec = AUICommandExecutor.GetInstance();
            ToolBarButton button = (ToolBarButton)sender;
            AUICommandItem commandItem = button.CommandItem;
            // The connection is read from ECReportServer.Instance at click time, so a connection
            // set through ECReportUI.UpdateConnection is the one used.
            commandExec.ExecuteCommand(ECReportServer.Instance.Connection, commandItem.CommandId, commandItem.CommandArgs);
            }
        /// <summary>
        /// Event handler for a double click on a report in the nav tree view
        ///   1) Only works for report types
        ///   2) Launches a report viewer with the default template for the given report
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void treeView_DoubleClick(object sender, EventArgs e)
            {
            // This acts on the navigation control's selected node, not on the node under the
            // pointer.
            NavNode curNode = m_navControl.SelectedNode;
            if (null == curNode)
                {
                // Shouldn't be able to ever get here.
                return;
                }
            IECReport report;
            // report stays null when the key is missing or the value is not an IECReport, so
            // double-clicking a category does nothing.
            curNode.ExtendedData.TryGetValueAs<IECReport>("ECInstanceObject", out report);

            if (null != report)
                {
                // The FileNotFoundException handler has to precede the general Exception handler.
                // Only that case adds the exception message to the text shown.
                if (report.DefaultTemplate != null)
                    try
                        {
                        ECReportServer.Instance.GenerateReport(report, report.DefaultTemplate, null);
                        }
                    catch (System.IO.FileNotFoundException ex)
                        {
                        HandlingPolicy.Apply(ex);
                        string error = LocalizedStrings.CannotLoadExtension + "\n\n" + ex.Message;
                        RightToLeftAwareMessageBox.Show(error,
                            LocalizedStrings.CannotLoadExtensionCaption,
                            System.Windows.Forms.MessageBoxButtons.OK,
                            System.Windows.Forms.MessageBoxIcon.Error,
                            System.Windows.Forms.MessageBoxDefaultButton.Button1, (System.Windows.Forms.MessageBoxOptions)0);
                        }
                    catch (Exception ex)
                        {
                        HandlingPolicy.Apply(ex);
                        RightToLeftAwareMessageBox.Show(LocalizedStrings.ErrorGeneratingReport,
                            LocalizedStrings.ErrorGeneratingReportCaption,
                            MessageBoxButtons.OK, MessageBoxIcon.Error,
                            MessageBoxDefaultButton.Button1, (MessageBoxOptions)0);
                        }
                else
                    {
                    // notify user that no default template is defined
                    System.Windows.Forms.MessageBox.Show(
                        LocalizedStrings.NoDefaultTemplateDefined,
                        LocalizedStrings.OpenReport, System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Information,
                        System.Windows.Forms.MessageBoxDefaultButton.Button1,
                        System.Windows.Forms.MessageBoxOptions.DefaultDesktopOnly);
                    }
                }
            }


        #region existing generated code


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
            {
            if (disposing)
                {
                EventHookManager.UnregisterEventHook(this);
                }
            if (disposing && (components != null))
                {
                components.Dispose();
                }
            base.Dispose(disposing);
            }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
            {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ECReportPresentationForm));
            this.contextMenuCategory = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.contextMenuReport = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.toolStripMain = new System.Windows.Forms.ToolStrip();
            this.splitContainerReportsUI = new System.Windows.Forms.SplitContainer();
            this.splitContainerReportsUI.SuspendLayout();
            this.SuspendLayout();
            // 
            // contextMenuCategory
            // 
            this.contextMenuCategory.Name = "contextMenuCategory";
            resources.ApplyResources(this.contextMenuCategory, "contextMenuCategory");
            // 
            // contextMenuReport
            // 
            this.contextMenuReport.Name = "contextMenuReport";
            resources.ApplyResources(this.contextMenuReport, "contextMenuReport");
            // 
            // toolStripMain
            // 
            this.toolStripMain.ImageScalingSize = new System.Drawing.Size(24, 24);
            resources.ApplyResources(this.toolStripMain, "toolStripMain");
            this.toolStripMain.Name = "toolStripMain";
            // 
            // splitContainerReportsUI
            // 
            resources.ApplyResources(this.splitContainerReportsUI, "splitContainerReportsUI");
            this.splitContainerReportsUI.Name = "splitContainerReportsUI";
            // 
            // ECReportPresentationForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.splitContainerReportsUI);
            this.Controls.Add(this.toolStripMain);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "ECReportPresentationForm";
            this.splitContainerReportsUI.ResumeLayout(false);
            this.ResumeLayout(false);
            this.PerformLayout();

            }

        #endregion

        #endregion
        }
    }
