using System;
using System.Windows.Forms;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;
using Bentley.EC.Presentation.Content;
using Bentley.Collections;
using System.IO;
using Bentley.General.Switchboard;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.UI;
using Bentley.ECSystem.Repository;
using Bentley.ECObjects;
using System.Windows.Forms;
using Bentley.Exceptions;
using Bentley.UI.Controls.WinForms;
using Bentley.EC.Persistence.Query;
using System.Globalization;


namespace Bentley.EC.ReportingServices.UI
{
    /// <summary>
    /// UI for Report Server
    /// </summary>
    public class ECReportInstanceEditor : UserControl
    {
        /// <summary>
        /// Combined with a .state extension under the local user application data path, so every
        /// editor shares this one file.
        /// </summary>
        internal const string EC_REPORT_PROPERTYPANE_STATEFILE_NAME = "ECReportInstanceEditor.PropertyPane";

        private IECInstance m_instance;
        private NavNode m_navNode;
        private ContentGroup m_contentGroup;
        private IExtendedParameters m_extendedParameters;

        private ECPropertyPane m_ecPropertyGrid;

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Creates the editor for the report instance of the given navigation node.
        /// </summary>
        /// <param name="navNode">The navigation node whose instance is edited.</param>
        /// <param name="group">The content group used to retrieve the instance.</param>
        /// <param name="extendedParameters">Container of user supplied parameters.</param>
        public ECReportInstanceEditor(NavNode navNode, ContentGroup group, IExtendedParameters extendedParameters)
        {
            InitializeComponent();
            m_navNode = navNode;
            m_contentGroup = group;
            m_extendedParameters = extendedParameters;
            // Needs the navigation node, group and parameters, so it runs after they are stored.
            initializePropertyGrid();
        }

        /// <summary>
        /// Gets the selected instance and initializes the property grid.
        /// </summary>
        private void initializePropertyGrid()
        {
            // Contents always come from the report server's connection.
            RepositoryConnection connection = ECReportServer.Instance.ReportsConnection;

            //Get all the instances to show
            ECInstanceListSet instanceListSet = new ECInstanceListSet();
            ECInstanceList ecrInstanceList = new ECInstanceList();
            // Int32.MaxValue as page size fetches every element in one page. The container is
            // disposed once they are copied.
            using (ContentServicePageableContainer container = ContentServiceFactory.GetService().GetContents(connection, m_contentGroup, m_navNode, Int32.MaxValue, m_extendedParameters))
            {
                for (int i = 0; i < container.Count; i++)
                {
                    ecrInstanceList.Add(container.GetElementAsECInstance(i));
                }
            }
            // Exactly one instance is edited. With none or several the editor stays empty, and
            // m_instance stays null, so CheckFields does nothing.
            if (1 != ecrInstanceList.Count)
            {
                return;
            }

            IECInstance sourceInstance = ecrInstanceList[0];
            // The copy keeps the last accepted values. The grid edits the source instance, and
            // CheckFields either copies a new value into the copy or restores the old one from it.
            m_instance = sourceInstance.Clone() as IECInstance;

            sourceInstance.ECPropertyValueChanged += new ECPropertyValueChangedHandler(CheckFields);

            // add these instances to the list which will load the MPG
            instanceListSet.Add(ecrInstanceList);

            string statePath = Path.Combine(StandardFileLocations.LocalUserApplicationDataPath, ECReportInstanceEditor.EC_REPORT_PROPERTYPANE_STATEFILE_NAME + ".state");
            m_ecPropertyGrid = new ECPropertyPane(instanceListSet, null, null, "", true, true, true, statePath, 200);
            m_ecPropertyGrid.Dock = DockStyle.Fill;
            m_ecPropertyGrid.RefreshAllPropertyGrids();

            this.Controls.Add(m_ecPropertyGrid);
        }

        /// <summary>
        /// Checks if the changed value is valid. Throws exception, if value is null otherwise updates the value in the m_instance.
        /// </summary>
        /// <param name="sender">EC Property Grid.</param>
        /// <param name="args">Contains the property whose value is being changed.</param>
        private void CheckFields(object sender, ECPropertyValueChangedEventArgs args)
        {
            try
            {
                if (null == m_instance)
                    return;

                // Every property is treated as required. A null or empty value is never copied
                // into m_instance and gets the required-field message.
                if (!args.PropertyValue.IsNull && !string.IsNullOrEmpty(args.PropertyValue.StringValue))
                {
                    if ("ECQUERY_DEFINITION" == args.PropertyValue.Property.Name)
                    {
                        string errorMessage;
                        // XMLQueryReader returns null if the query is Invalid.
                        ECQuery ecrQuery = XMLQueryReader.ReadQuery(args.PropertyValue.StringValue, out errorMessage);

                        // An unreadable query shows the reader's error and is replaced by the last
                        // accepted query, provided that stored query still reads and is not null.
                        if (null == ecrQuery)
                        {
                            RightToLeftAwareMessageBox.Show(errorMessage, LocalizedStrings.InvalidQueryCaption, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, 0);
                            ecrQuery = XMLQueryReader.ReadQuery(m_instance["ECQUERY_DEFINITION"].StringValue, out errorMessage);
                            if (null == ecrQuery)
                            {
                                return;
                            }
                            IECPropertyValue propvalue = m_instance[args.PropertyValue.Property.Name];
                            if (!propvalue.IsNull)
                            {
                                args.PropertyValue.StringValue = propvalue.StringValue;
                                m_ecPropertyGrid.RefreshProperties();
                                return;
                            }
                        }
                    }
                    // Accepted values go into the copy so later rejections restore to them.
                    m_instance[args.PropertyValue.Property.Name].StringValue = args.PropertyValue.StringValue;
                    return;
                }
                // THE CODE FOR WHEN IT IS NOT VALID:
                RightToLeftAwareMessageBox.Show(
                    String.Format(CultureInfo.CurrentCulture, LocalizedStrings.EditCategoryFormRequiredField, args.PropertyValue.Property.DisplayLabel),
                    this.Text, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1, 0);
                IECPropertyValue originalvalueinInstance = m_instance[args.PropertyValue.Property.Name];
                // If the copy holds no value either, the rejected value stays in the grid.
                if (!originalvalueinInstance.IsNull)
                {
                    args.PropertyValue.StringValue = originalvalueinInstance.StringValue;
                    m_ecPropertyGrid.RefreshProperties();
                }
            }
            catch (Exception ex)
            {
                // Errors go to HandlingPolicy, so none leaves the property-changed event.
                HandlingPolicy.Apply(ex);
            }
        }

        /// <summary>
        /// Releases the resources used by the control.
        /// </summary>
        /// <param name="disposing">true to release managed resources as well.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ECReportInstanceEditor));
            this.SuspendLayout();
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Name = "ECReportInstanceEditor";
            this.ResumeLayout(false);
        }
    }
}
