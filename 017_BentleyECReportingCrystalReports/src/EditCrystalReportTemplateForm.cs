/*
 * Lets the user edit a crystal report template's instance in a modal property pane. The
 * constructor adds a category custom attribute to the CRYSTAL_REPORT_TEMPLATE class of the report
 * schema. It then wraps the template's instance as the single entry of an instance list set and
 * builds the pane from that set. A property-change handler keeps OK enabled only while both the
 * template name and the template location are non-empty. EditCrystalReportTemplate shows the
 * dialog and returns the template only after OK was clicked.
 */
using System;
using System.Windows.Forms;
using Bentley.EC.ReportingServices;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.UI;
using Bentley.EC.Persistence;
using Bentley.ECSystem.Configuration;
using System.Drawing.Design;
using System.Security.Permissions;
using Bentley.ECObjects.Schema;
namespace Bentley.EC.Reporting.CrystalReports
{
    /// <summary>
    /// A modal dialog form to create and edit ECCrystalReportTemplate
    /// </summary>
    public partial class EditCrystalReportTemplateForm : Form
        {
        private IECCrystalReportTemplate m_ecCrystalReportTemplate;
        private ECPropertyPane m_propertyPane;
        /// <summary>
        /// Only okButton_Click sets this flag. Closing the dialog by any other means leaves it
        /// false.
        /// </summary>
        private bool okClicked;
 
        /// <summary>
        /// Create an instance of edit crystal report template form
        /// </summary>
        /// <param name="template">instance of crysatl report template object to be edited</param>
        /// <param name="captionTitle">caption of the form</param>
        public EditCrystalReportTemplateForm(IECReportTemplate template, string captionTitle)
            {
            InitializeComponent();
            // The caption set here is replaced by captionTitle at the end of the constructor.
            setLocalizedStringDesignerValues();
            IECSchema schema = ECReportServer.Instance.ReportSchema;

            ECClass ecClass = schema["CRYSTAL_REPORT_TEMPLATE"];
            ECCategory category = ECPropertyPane.CreateCategory (
                LocalizedStrings.TemplatePropertyPane, 
                LocalizedStrings.TemplatePropertyPane, 
                string.Empty, 
                300000, 
                true);

            // The attribute is set on the class held by the report server's schema, so the change
            // reaches that class itself and is applied again each time the form is constructed.
            ecClass.SetCustomAttribute(category);

            // The template must implement IECCrystalReportTemplate. Otherwise this cast gives null
            // and the next line throws.
            m_ecCrystalReportTemplate = template as IECCrystalReportTemplate;

            ECInstanceList rootList = new ECInstanceList();
            rootList.Add(m_ecCrystalReportTemplate.Instance);

            ECInstanceListSet ecClassList = new ECInstanceListSet();
            // With one list holding one instance, InstanceListSet[0][0] in the change handler
            // always refers to this template's instance.
            ecClassList.Add(rootList);

            // Create the Property Pane
            m_propertyPane = new ECPropertyPane(ecClassList, null, null, string.Empty, true, true, true, string.Empty, 200);

            m_propertyPane.Anchor = AnchorStyles.Bottom | AnchorStyles.Top | AnchorStyles.Right | AnchorStyles.Left;
            m_propertyPane.Location = new System.Drawing.Point(12, 10);
            // The pane is 32 pixels narrower than the form and starts 100 pixels tall. Its
            // four-side anchor then resizes it with the form.
            m_propertyPane.Size = new System.Drawing.Size(this.Size.Width- 32, 100);
            m_propertyPane.GroupPanels.First.Header.Enabled = false; //Disable the category
           
            // This handler enables or disables OK; it is run once here so OK reflects the initial
            // property values, and again whenever a property changes.
            m_propertyPane.InstanceListSet[0][0].ECPropertyValueChanged += new ECPropertyValueChangedHandler(EditCrystalReportTemplateForm_ECPropertyValueChanged);
            EditCrystalReportTemplateForm_ECPropertyValueChanged(this, null);
            Controls.Add(m_propertyPane);
            Text = captionTitle;
            }

        /// <summary>
        /// Returns the edited ECCrystalReportTemplate object
        /// </summary>
        /// <returns>null if user did not click OK</returns>
        public IECCrystalReportTemplate EditCrystalReportTemplate()
            {
            // ShowDialog blocks until okButton_Click or cancelButton_Click calls Close, or the
            // user closes the window.
            this.ShowDialog();
            if(okClicked)
                return m_ecCrystalReportTemplate;
            else
                return null;
            }

        #region event handling methods
        private void EditCrystalReportTemplateForm_ECPropertyValueChanged(object sender, ECPropertyValueChangedEventArgs args)
            {
            // Both properties must be non-null and non-empty. For example, a name of "Site" with
            // an empty location disables OK; filling in the location enables it.
            IECInstance ecCrystalReportTemplateInstance = m_propertyPane.InstanceListSet[0][0];
            // Disable OK button if both Template Name and Template Location properties not set
            if((ecCrystalReportTemplateInstance["TEMPLATE_NAME"].IsNull) || string.IsNullOrEmpty(ecCrystalReportTemplateInstance["TEMPLATE_NAME"].StringValue) ||
                (ecCrystalReportTemplateInstance["TEMPLATE_LOCATION"].IsNull) || string.IsNullOrEmpty(ecCrystalReportTemplateInstance["TEMPLATE_LOCATION"].StringValue))
                {
                okButton.Enabled = false;
                }
            else
                {
                okButton.Enabled = true;
                }
            }
        private void okButton_Click(object sender, EventArgs e)
            {
            okClicked = true;
            Close();
            }
        private void cancelButton_Click(object sender, EventArgs e)
            {
            // The field is cleared on cancel. Since okClicked stays false,
            // EditCrystalReportTemplate returns null in this case either way.
            m_ecCrystalReportTemplate = null;
            Close();
            }
        #endregion

        #region helper methods

        private void setLocalizedStringDesignerValues()
            {
            okButton.Text = LocalizedStrings.OK;
            cancelButton.Text = LocalizedStrings.Cancel;
            this.Text = LocalizedStrings.CreateNewTemplate;
            }
        #endregion

        #region cleanup methods
        protected override void Dispose(bool disposing)
            {
            if(disposing && (components != null))
                {
                components.Dispose();
                }
            // The pane is set to null after disposal so that a repeated Dispose call skips it.
            if(null != m_propertyPane)
                {
                m_propertyPane.Dispose();
                m_propertyPane = null;
                }

            base.Dispose(disposing);
            }

        #endregion
        }
    }
