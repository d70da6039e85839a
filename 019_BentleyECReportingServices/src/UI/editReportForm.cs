/*
 * Shows a modal dialog that edits a report's basic string properties and chooses which stored
 * templates are attached to it and which is its default. The constructor loads a copy of the
 * report instance into a property pane, so nothing on the passed-in report changes until OK is
 * accepted. The attached templates live in m_selectedTemplates, keyed by template InstanceId. Bold
 * text marks state in both grids: in templatesGrid it means the template is attached, and in
 * templateTypeGrid it marks the default template's type. Selecting a type refills templatesGrid
 * from ECReportServer. OK validates the attached templates, builds a new ECReport from the edited
 * copy and writes the templates and default onto it, which EditReport then returns.
 */
namespace Bentley.EC.ReportingServices.UI
    {
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Windows.Forms;
    using System.Drawing;
    using System.ComponentModel;
    using Bentley.ECObjects.UI;
    using Bentley.ECObjects.Instance;
    using Bentley.Exceptions;
    using Bentley.ECObjects.Schema;
    using Bentley.EC.ReportingServices;
    using Bentley.EC.PresentationServices;
    using Bentley.EC.PresentationServices.Schema;
    using Bentley.EC.Persistence.Query;
    using Bentley.UI.Controls.WinForms;
    using Bentley.UI.WinForms.Controls;
    using Bentley.EC.ReportingServices.UI.CustomActionHelperDialogs;

    /// <summary>
    /// Lets the user edit a report's properties and the templates attached to it.
    /// </summary>
    public class EditReportForm : Form
        {
        /// <summary>
        /// Holds the edited copy of the report instance; the instance at [0][0] is what updateUI
        /// checks and what okButton_Click wraps in a new ECReport.
        /// </summary>
        private ECPropertyPane m_propertyPane;
        /// <summary>
        /// Starts as the report passed in, is replaced by a new ECReport when OK succeeds, and is
        /// set to null on cancel.
        /// </summary>
        private IECReport m_ecReport;
        /// <summary>
        /// Attached templates keyed by the template instance's InstanceId; Dictionary.Add throws on
        /// a duplicate key, so every add path removes the key first or starts from distinct ids.
        /// </summary>
        private IDictionary<string, IECReportTemplate> m_selectedTemplates;
        /// <summary>
        /// Set only at the end of okButton_Click, after every check has passed; EditReport returns
        /// a report only when it is true.
        /// </summary>
        private bool okClicked;
        /// <summary>
        /// Starts as the report's default template, changes through the set-as-default button, and
        /// is written onto the new report on OK.
        /// </summary>
        private IECReportTemplate m_defaultTemplate;
        private IContainer components;
        private Button okButton;
        private Button cancelButton;
        private GroupBox groupBox1;
        private DataGridView templatesGrid;
        private Button buttonEditTemplate;
        private Button buttonRemoveTemplate;
        private Button buttonAddTemplate;
        private ToolTip toolTipReport;
        private Button button_setAsDefault;
        private DataGridView templateTypeGrid;
        private DataGridViewTextBoxColumn templateName;
        private DataGridViewTextBoxColumn templateTypeColumn;
        private Button buttonAttachDetachTemplate;

        /// <summary>
        /// The order matters: InitializeComponent creates the controls the localization step writes
        /// to, and the caption is assigned after that step, so captionTitle replaces the
        /// CreateNewReport title it sets.
        /// </summary>
        protected internal EditReportForm(IECReport report, string captionTitle)
            {
            InitializeComponent();
            setLocalizedStringDesignerValues();
            m_selectedTemplates = new Dictionary<string, IECReportTemplate>();
            if (report.SupportedTemplates.Count > 0)
                {
                foreach (IECReportTemplate template in report.SupportedTemplates)
                    {
                    // Two supported templates with the same InstanceId would make this Add throw
                    // and abort the constructor.
                    m_selectedTemplates.Add(template.Instance.InstanceId, template);
                    }
                }
            m_defaultTemplate = report.DefaultTemplate;
            m_ecReport = report;
            // The pane edits a copy, so a cancel discards all edits and OK builds a new ECReport
            // from the copy rather than changing the original instance.
            IECInstance instance = CopyInstance(m_ecReport.Instance);
            ECInstanceList instanceList = new ECInstanceList();
            instanceList.Add(instance);
            ECInstanceListSet instanceListSet = new ECInstanceListSet();
            instanceListSet.Add(instanceList);
            m_propertyPane = new ECPropertyPane(instanceListSet, null, null, "", true, true, true, "", 200);
            // Every property edit in the pane re-runs updateUI, which keeps the OK button's
            // enabled state in step with the edited values.
            this.m_propertyPane.InstanceListSet[0][0].ECPropertyValueChanged += new ECPropertyValueChangedHandler(NewReportForm_ECPropertyValueChanged);
            m_propertyPane.Anchor = ((System.Windows.Forms.AnchorStyles)((AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right)));
            m_propertyPane.Location = new System.Drawing.Point(12, 10);
            // Width is the form width minus 32, so a 500-pixel form gives a 468-pixel pane that
            // starts 12 pixels from the left edge and stretches with the form because of the
            // anchor.
            m_propertyPane.Size = new System.Drawing.Size(this.Size.Width - 32, 100);
            m_propertyPane.GroupPanels.First.Header.Enabled = false;
            this.Controls.Add(m_propertyPane);
            m_propertyPane.SelectProperty(instance.ClassDefinition.Name, "NAME");
            // This only fills the type grid; choosing and bolding a type row waits for the Load
            // handler, after the form is created.
            initializeForm();
            this.Text = captionTitle;
            // A null argument sets the initial OK state without showing the invalid-query message
            // box.
            updateUI(null);
            }

        /// <summary>
        /// Makes a new instance of the same class with the same InstanceId and copies only NAME,
        /// ECQUERY_DEFINITION, DESCRIPTION and DISPLAY_LABEL, and only when they are non-null. Any
        /// other property keeps the value a fresh instance has. Keeping the InstanceId means
        /// okButton_Click sees a non-empty id for an existing report and raises change
        /// notifications for these four properties.
        /// </summary>
        private static IECInstance CopyInstance(IECInstance instance)
            {
            IECInstance copy = instance.ClassDefinition.CreateInstance();
            copy.InstanceId = instance.InstanceId;
            IECPropertyValue value = instance["NAME"];
            if (!value.IsNull) copy["NAME"].StringValue = value.StringValue;
            value = instance["ECQUERY_DEFINITION"];
            if (!value.IsNull) copy["ECQUERY_DEFINITION"].StringValue = value.StringValue;
            value = instance["DESCRIPTION"];
            if (!value.IsNull) copy["DESCRIPTION"].StringValue = value.StringValue;
            value = instance["DISPLAY_LABEL"];
            if (!value.IsNull) copy["DISPLAY_LABEL"].StringValue = value.StringValue;
            return copy;
            }

        /// <summary>
        /// ShowDialog blocks until the form closes; the result is the report built by
        /// okButton_Click, or null when the dialog was closed any other way.
        /// </summary>
        public IECReport EditReport()
            {
            this.ShowDialog();
            if (okClicked)
                {
                return m_ecReport;
                }
            else
                return null;
            }

        /// <summary>
        /// The title set at the end is overwritten by the constructor's caption, which is assigned
        /// after this call.
        /// </summary>
        private void setLocalizedStringDesignerValues()
            {
            this.okButton.Text = LocalizedStrings.OK;
            this.cancelButton.Text = LocalizedStrings.Cancel;
            this.groupBox1.Text = LocalizedStrings.ReportTemplateInfo;
            button_setAsDefault.Text = LocalizedStrings.SetAsDefault;
            templateTypeColumn.HeaderText = LocalizedStrings.TemplateType;
            // The attach button's text doubles as its state: buttonAttachDetachTemplate_Click
            // compares it with LocalizedStrings.Attach to decide between attaching and detaching.
            buttonAttachDetachTemplate.Text = LocalizedStrings.Attach;
            toolTipReport.SetToolTip(buttonAttachDetachTemplate, LocalizedStrings.EditSelectedTemplate);
            toolTipReport.SetToolTip(button_setAsDefault, LocalizedStrings.EditSelectedTemplate);
            buttonRemoveTemplate.Text = LocalizedStrings.Remove;
            toolTipReport.SetToolTip(buttonRemoveTemplate, LocalizedStrings.DeleteSelectedTemplate);
            buttonAddTemplate.Text = LocalizedStrings.Add;
            toolTipReport.SetToolTip(buttonAddTemplate, LocalizedStrings.AddNewTemplate);
            buttonEditTemplate.Text = LocalizedStrings.Edit;
            toolTipReport.SetToolTip(buttonEditTemplate, LocalizedStrings.EditSelectedTemplate);
            templateName.HeaderText = LocalizedStrings.Templates;
            this.Text = LocalizedStrings.CreateNewReport;
            }

        /// <summary>
        /// Adds one row per template factory on the server, showing its FactoryDescription and
        /// storing the descriptor in Tag; getSelectedTemplateType later casts that Tag to
        /// IECReportTemplateFactory.
        /// </summary>
        private void initializeForm()
            {
            int rowIndex;
            foreach (IECReportPresentationDescriptor templateFactory in ECReportServer.Instance.TemplateFactories)
                {
                rowIndex = templateTypeGrid.Rows.Add(templateFactory.FactoryDescription);
                templateTypeGrid.Rows[rowIndex].Tag = templateFactory;
                }
            }

        /// <summary>
        /// Runs on Load. It looks for the row whose text equals the FactoryDescription of the
        /// default template's factory, or of the server's default factory when the report has no
        /// default, bolds it and selects it. With no match, row 0 is selected. The selection raises
        /// SelectionChanged, which fills templatesGrid for that type.
        /// </summary>
        private void initialize_templateTypeGrid()
            {
            int rowIndex = 0;
            if (m_defaultTemplate != null)
                {
                IECReportPresentationDescriptor reportPresentationDesc = ((IECReportPresentationDescriptor)ECReportServer.Instance.GetTemplateFactoryForTemplate(m_defaultTemplate));
                for (int i = 0; i < templateTypeGrid.Rows.Count; i++)
                    {
                    if (reportPresentationDesc.FactoryDescription == templateTypeGrid.Rows[i].Cells[0].Value.ToString())
                        {
                        boldRowInGrid(templateTypeGrid, i);
                        rowIndex = i;
                        break;
                        }
                    }
                }
            else if (ECReportServer.DefaultTemplateFactory != null)
                {
                for (int i = 0; i < templateTypeGrid.Rows.Count; i++)
                    {
                    if (((IECReportPresentationDescriptor)ECReportServer.DefaultTemplateFactory).FactoryDescription == templateTypeGrid.Rows[i].Cells[0].Value.ToString())
                        {
                        boldRowInGrid(templateTypeGrid, i);
                        rowIndex = i;
                        break;
                        }
                    }
                }
            // Any row the grid already has selected is cleared first, so rowIndex is left as the
            // only selected row.
            if (templateTypeGrid.Rows.Count > 0)
                {
                if (templateTypeGrid.SelectedCells.Count != 0)
                    {
                    templateTypeGrid.Rows[templateTypeGrid.SelectedCells[0].RowIndex].Selected = false;
                    }
                templateTypeGrid.Rows[rowIndex].Selected = true;
                }
            } 

        /// <summary>
        /// OK is enabled only when NAME, ECQUERY_DEFINITION and DISPLAY_LABEL are all non-null and
        /// non-empty and the query text parses through XMLQueryReader; DESCRIPTION may be empty.
        /// The parse error is shown only when the edit that triggered this call was to
        /// ECQUERY_DEFINITION, so editing another property while the query is invalid just keeps OK
        /// disabled.
        /// </summary>
        private void updateUI(ECPropertyValueChangedEventArgs args)
            {
            IECInstance instance = m_propertyPane.InstanceListSet[0][0];

            if (instance == null)
                {
                this.okButton.Enabled = false;
                return;
                }
            if (instance["NAME"].IsNull || instance["ECQUERY_DEFINITION"].IsNull || instance["DISPLAY_LABEL"].IsNull ||
                string.IsNullOrEmpty(instance["NAME"].StringValue) || string.IsNullOrEmpty(instance["ECQUERY_DEFINITION"].StringValue) ||
                string.IsNullOrEmpty(instance["DISPLAY_LABEL"].StringValue))
                {
                this.okButton.Enabled = false;
                return;
                }

            this.okButton.Enabled = true;
            string error;
            ECQuery query = XMLQueryReader.ReadQuery(instance["ECQUERY_DEFINITION"].StringValue, out error);
            if (query == null)
                {
                this.okButton.Enabled = false;
                if (args != null && args.PropertyValue.Property.Name == "ECQUERY_DEFINITION")
                    {
                    // The error text filled in by ReadQuery is shown as the message body.
                    RightToLeftAwareMessageBox.Show(error, LocalizedStrings.InvalidQueryCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                    }
                }
            }

        /// <summary>
        /// A negative index means no template is attached, and the first row is selected instead;
        /// callers only call this when the grid has rows.
        /// </summary>
        private void highLightSelectedCell(int rowIndex)
            {
            if (rowIndex < 0)
                {
                rowIndex = 0;
                }
            templatesGrid[0, rowIndex].Selected = true;
            }

        /// <summary>
        /// Bold is the only marker of attached or default state, so this returns the first row
        /// whose own font is bold, or -1. A row with no font of its own counts as not bold.
        /// </summary>
        private static int getCurrentBoldRowIndex(DataGridView dataGrid)
            {
            for (int i = 0; i < dataGrid.Rows.Count; i++)
                {
                if (dataGrid.Rows[i].DefaultCellStyle.Font != null && dataGrid.Rows[i].DefaultCellStyle.Font.Bold)
                    {
                    return i;
                    }
                }
            return -1;
            }

        /// <summary>
        /// Templates are matched by Name, not by InstanceId, so any template sharing a name with an
        /// attached one is also shown bold.
        /// </summary>
        private bool templateIsAssociatedToReport(IECReportTemplate template)
            {
            if (m_ecReport == null || m_selectedTemplates == null)
                {
                return false;
                }
            foreach (IECReportTemplate t in m_selectedTemplates.Values)
                {
                if (t.Name == template.Name)
                    {
                    return true;
                    }
                }
            return false;
            }

        /// <summary>
        /// Runs after boldSelectedRowInGrid, so the bold row is the one just selected. Detaching
        /// every template in the grid first leaves at most one attached template per type. For
        /// example, with A of type X and B of type Y attached, attaching C of type Y removes B,
        /// keeps A and adds C.
        /// </summary>
        private void attachTemplate()
            {
            if (this.templatesGrid.SelectedCells.Count == 0)
                {
                return;
                }
            int rowIndex = getCurrentBoldRowIndex(this.templatesGrid);
            if (rowIndex == -1)
                {
                return;
                }
            IECReportTemplate template = (IECReportTemplate)this.templatesGrid.Rows[rowIndex].Tag;
            detachAllTemplatesInGrid();
            m_selectedTemplates.Add(template.Instance.InstanceId, template);
            this.updateUI(null);
            }

        /// <summary>
        /// templatesGrid holds only the selected type's templates, so this detaches templates of
        /// that type and leaves other types' attachments in place.
        /// </summary>
        private void detachAllTemplatesInGrid()
            {
            for (int i = 0; i < this.templatesGrid.Rows.Count; i++)
                {
                IECReportTemplate t = (IECReportTemplate)this.templatesGrid.Rows[i].Tag;
                if (m_selectedTemplates.ContainsKey(t.Instance.InstanceId))
                    {
                    m_selectedTemplates.Remove(t.Instance.InstanceId);
                    }
                }
            }

        /// <summary>
        /// Returns null when no type row is selected.
        /// </summary>
        private IECReportTemplateFactory getSelectedTemplateType()
            {
            if (this.templateTypeGrid.SelectedCells.Count == 0)
                {
                return null;
                }
            return (IECReportTemplateFactory)templateTypeGrid.Rows[templateTypeGrid.SelectedCells[0].RowIndex].Tag;
            }

        /// <summary>
        /// Makes the template currently attached (bold) in templatesGrid the default. When none is
        /// attached, m_defaultTemplate keeps its old value.
        /// </summary>
        private void setDefaultTemplate()
            {
            if (this.templateTypeGrid.SelectedCells.Count == 0)
                {
                return;
                }
            int rowIndex = getCurrentBoldRowIndex(templatesGrid);
            if (rowIndex == -1)
                {
                return;
                }
            m_defaultTemplate = ((IECReportTemplate)templatesGrid.Rows[rowIndex].Tag);
            }

        private static void boldSelectedRowInGrid(DataGridView dataGrid)
            {
            if (dataGrid.SelectedCells.Count == 0)
                {
                return;
                }
            int rowIndex = dataGrid.SelectedCells[0].RowIndex;
            boldRowInGrid(dataGrid, rowIndex);
            }

        /// <summary>
        /// Keeps at most one bold row per grid by setting the current bold row back to regular
        /// before bolding the target. The bold font is derived from the row's inherited font, or
        /// the grid's font when that is null.
        /// </summary>
        private static void boldRowInGrid(DataGridView dataGrid, int rowIndex)
            {
            if (dataGrid == null || dataGrid.Rows.Count < rowIndex)
                {
                return;
                }
            int row = getCurrentBoldRowIndex(dataGrid);
            if (row != -1)
                {
                Font curFont = dataGrid.Rows[row].DefaultCellStyle.Font;
                dataGrid.Rows[row].DefaultCellStyle.Font = new Font(curFont, FontStyle.Regular);
                }
            // Row styles may have no font of their own, which is why the inherited style is read
            // here instead of DefaultCellStyle.
            Font font = dataGrid.Rows[rowIndex].InheritedStyle.Font ?? dataGrid.Font;
            dataGrid.Rows[rowIndex].DefaultCellStyle.Font = new Font(font, FontStyle.Bold);
            }

        private static void unboldSelectedRowInGrid(DataGridView dataGrid)
            {
            if (dataGrid.SelectedCells.Count == 0)
                {
                return;
                }
            int rowIndex = dataGrid.SelectedCells[0].RowIndex;
            unboldRowInGrid(dataGrid, rowIndex);
            }

        /// <summary>
        /// A row with no font of its own was never bolded, so it is left as it is.
        /// </summary>
        private static void unboldRowInGrid(DataGridView dataGrid, int rowIndex)
            {
            if (dataGrid == null || dataGrid.Rows.Count < rowIndex)
                {
                return;
                }
            DataGridViewCellStyle style = dataGrid.Rows[rowIndex].DefaultCellStyle;
            if (style == null || style.Font == null)
                {
                return;
                }
            dataGrid.Rows[rowIndex].DefaultCellStyle.Font = new Font(style.Font, FontStyle.Regular);
            }

        /// <summary>
        /// Set-as-default is usable only when a template of the selected type is attached. When
        /// none is, the selected type row is also set back to regular, although m_defaultTemplate
        /// is not changed here.
        /// </summary>
        private void enableDisableSetAsDefaultButton()
            {
            int row = getCurrentBoldRowIndex(templatesGrid);
            if (row == -1)
                {
                this.button_setAsDefault.Enabled = false;
                unboldSelectedRowInGrid(this.templateTypeGrid);
                return;
                }
            this.button_setAsDefault.Enabled = true;
            }

        /// <summary>
        /// The text is reset to Attach first and becomes Detach only when the selected template row
        /// is bold, which means it is attached.
        /// </summary>
        private void changeAttachDetachButtonText()
            {
            if (templatesGrid.SelectedCells.Count == 0)
                {
                return;
                }
            this.buttonAttachDetachTemplate.Text = LocalizedStrings.Attach;
            int rowIndex = templatesGrid.SelectedCells[0].RowIndex;
            DataGridViewCellStyle style = templatesGrid.Rows[rowIndex].DefaultCellStyle;
            if (style == null || style.Font == null)
                {
                return;
                }
            if (style.Font.Bold)
                {
                buttonAttachDetachTemplate.Text = LocalizedStrings.Detach;
                }
            }

        /// <summary>
        /// UnsetDefault is shown only when the default template's ReportTemplateFactoryName equals
        /// the selected factory's ToString(), the same string populateTemplatesInGrid uses to match
        /// templates to a type.
        /// </summary>
        private void changeSetAsDefaultButtonText()
            {
            if (templateTypeGrid.SelectedCells.Count == 0)
                {
                return;
                }
            if (m_defaultTemplate == null)
                {
                button_setAsDefault.Text = LocalizedStrings.SetAsDefault;
                return;
                }
            if (m_defaultTemplate.ReportTemplateFactoryName != this.getSelectedTemplateType().ToString())
                {
                button_setAsDefault.Text = LocalizedStrings.SetAsDefault;
                return;
                }
            button_setAsDefault.Text = LocalizedStrings.UnsetDefault;
            }

        void NewReportForm_ECPropertyValueChanged(object sender, ECPropertyValueChangedEventArgs args)
            {
            updateUI(args);
            }

        /// <summary>
        /// Rebuilds templatesGrid for one type. It lists every server template whose
        /// ReportTemplateFactoryName equals templateType.ToString() (ignoring case), bolds the
        /// attached ones, and stores each template in its row's Tag. A type with no templates that
        /// is not multi-template gets its factory's DefaultTemplate registered on the server and
        /// listed. Rows are then sorted by name, and the bold row, or the first row, is selected.
        /// </summary>
        private void populateTemplatesInGrid(object templateType)
            {
            if (ECReportServer.Instance == null || templateType == null)
                {
                return;
                }
            // The column header shows which type the list belongs to.
            templatesGrid.Columns[0].HeaderText = ((IECReportPresentationDescriptor)templateType).FactoryDescription;
            int templateCount = 0;
            string templateTypeName = templateType.ToString();
            // Clearing first means templates of the previously selected type do not stay in the
            // grid.
            templatesGrid.Rows.Clear();
            int rowIndex;
            foreach (IECReportTemplate t in ECReportServer.Instance.Templates)
                {
                if (String.Compare(t.ReportTemplateFactoryName, templateTypeName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                    templateCount++;
                    rowIndex = templatesGrid.Rows.Add(new object[] { t.Name });
                    if (templateIsAssociatedToReport(t))
                        {
                        boldRowInGrid(templatesGrid, rowIndex);
                        }
                    templatesGrid.Rows[rowIndex].Tag = t;
                    }
                }
            if (templateCount == 0)
                {
                IECReportTemplateFactory selectedTemplateType = getSelectedTemplateType();
                IECReportMultiTemplateSupport s = selectedTemplateType as IECReportMultiTemplateSupport;
                // Multi-template types start empty and rely on the Add button, so no default
                // template is created for them.
                if (s != null) // don't create a default template if the template type supports multiple templates
                    {
                    return;
                    }
                IECReportTemplate template = selectedTemplateType.DefaultTemplate;
                if (template != null)
                    {
                    ECReportServer.Instance.AddTemplate(template);
                    rowIndex = templatesGrid.Rows.Add(new object[] { template.Name });
                    templatesGrid.Rows[rowIndex].Tag = template;
                    }
                }
            if (templatesGrid.Rows.Count > 0)
                {
                // Bold is stored in each row's own style, so it moves with the row when sorting;
                // the bold index is therefore looked up after the sort.
                templatesGrid.Sort(this.templatesGrid.Columns[0], ListSortDirection.Ascending);
                rowIndex = getCurrentBoldRowIndex(templatesGrid);
                highLightSelectedCell(rowIndex);
                }
            }

        /// <summary>
        /// Runs in order: warn about no attachments, build the new report, raise change
        /// notifications, validate each attached template, offer to detach invalid ones, then copy
        /// the templates and default onto the report and close.
        /// </summary>
        private void okButton_Click(object sender, EventArgs e)
            {
            #region "Check for validity of templates attached and show warning/error messages";
            // With nothing attached the user is asked a Yes/No question; Yes returns to the dialog
            // so a template can be attached, and No continues with no templates.
            if (m_selectedTemplates.Count <= 0)
                {
                string messageString = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.AttachTemplateWarning, "\r");
                string messageBoxTitle = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.NoTemplateAttached);
                DialogResult result = RightToLeftAwareMessageBox.Show(this, messageString, messageBoxTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0);
                if (DialogResult.Yes == result)
                    {
                    return;
                    }
                }
            #endregion

            #region Create ECreport from modified values in grid
            // The category is read from the old report before it is replaced, because the new
            // ECReport is built only from the pane's instance; LastSelectedCategory is used when
            // the report had none.
            IECReportCategory category = m_ecReport.Category;
            if (category == null && ECReportUI.LastSelectedCategory != null)
                {
                category = ECReportUI.LastSelectedCategory;
                }
            this.m_ecReport = new ECReport(m_propertyPane.InstanceListSet[0][0]);
            this.m_ecReport.Category = category;
            #endregion

            #region trigger property value changed
            // Change notifications for the four copied properties are raised only for an instance
            // with a non-empty InstanceId.
            if (!String.IsNullOrEmpty(this.m_ecReport.Instance.InstanceId))
                {
                this.m_ecReport.Instance.OnECPropertyValueChanged(this.m_ecReport.Instance["NAME"]);
                this.m_ecReport.Instance.OnECPropertyValueChanged(this.m_ecReport.Instance["ECQUERY_DEFINITION"]);
                this.m_ecReport.Instance.OnECPropertyValueChanged(this.m_ecReport.Instance["DESCRIPTION"]);
                this.m_ecReport.Instance.OnECPropertyValueChanged(this.m_ecReport.Instance["DISPLAY_LABEL"]);
                }
            #endregion

            string invalidTemplates = string.Empty;
            this.Cursor = Cursors.WaitCursor;
            List<String> invalidTemplateInstances = new List<string>();
            // Each attached template is checked by its own factory. Failures are collected twice:
            // names for the message and InstanceIds for removal. A template whose check throws
            // shows an error box and is put in neither list, so it stays attached.
            foreach (IECReportTemplate template in m_selectedTemplates.Values)
                {
                IECReportTemplateFactory factory = ECReportServer.Instance.GetTemplateFactoryForTemplate(template);
                try
                    {
                    if (!factory.IsReportValidForTemplate(m_ecReport, template))
                        {
                        // Each invalid name is added on a new line, for example "\rA\rB" for two
                        // invalid templates.
                        invalidTemplates += ("\r" + template.Name);
                        invalidTemplateInstances.Add(template.Instance.InstanceId);
                        }
                    }
                catch (System.IO.FileNotFoundException fe)
                    {
                    HandlingPolicy.Apply(fe);
                    string cannotLoad = LocalizedStrings.CannotLoadExtension + "\n\n" + fe.Message;
                    RightToLeftAwareMessageBox.Show(cannotLoad, LocalizedStrings.CannotLoadExtensionCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                    }
                catch (Exception ex)
                    {
                    HandlingPolicy.Apply(ex);
                    RightToLeftAwareMessageBox.Show(LocalizedStrings.ErrorGeneratingReport, LocalizedStrings.ErrorGeneratingReportCaption, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                    }
                }
            // The wait cursor covers only the validation loop; every exception inside it is
            // caught, so this reset is reached.
            this.Cursor = Cursors.Default;

            #region Prompt invalid templates
            // Yes keeps the invalid templates and continues to save; No detaches them and returns
            // with the dialog still open.
            if (invalidTemplates.Length > 0)
                {
                string invalidTemplatesMessage = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.InvalidReportTemplates, invalidTemplates);
                string title = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.InvalidReportTemplatesCaption);
                DialogResult result = RightToLeftAwareMessageBox.Show(this, invalidTemplatesMessage, title, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, 0);
                if (result == DialogResult.No)
                    {
                    foreach (string templateInstance in invalidTemplateInstances)
                        {
                        if (m_selectedTemplates.ContainsKey(templateInstance))
                            {
                            m_selectedTemplates.Remove(templateInstance);
                            }
                        }
                    return;
                    }
                }
            #endregion

            // The report's template list is replaced entirely by the dictionary's contents, so
            // templates detached in the dialog are dropped.
            m_ecReport.SupportedTemplates.Clear();
            foreach (IECReportTemplate t in m_selectedTemplates.Values)
                {
                m_ecReport.SupportedTemplates.Add(t);
                }
            m_ecReport.DefaultTemplate = m_defaultTemplate;
            okClicked = true;
            this.Close();
            }

        /// <summary>
        /// Clears the report so nothing is handed back, then closes; okClicked stays false.
        /// </summary>
        private void cancelButton_Click(object sender, EventArgs e)
            {
            m_ecReport = null;
            this.Close();
            }

        /// <summary>
        /// Finds the factory whose ReportTemplateClass name matches the selected type, ignoring
        /// case; only a multi-template factory can create one. EditTemplate(null) opens an empty
        /// editor, and a null result means it was cancelled. The new template is registered on the
        /// server, then the grid is rebuilt to show it.
        /// </summary>
        private void buttonAddTemplate_Click(object sender, EventArgs e)
            {
            string templateType = getSelectedTemplateType().ReportTemplateClass.Name;
            foreach (IECReportTemplateFactory factory in ECReportServer.Instance.TemplateFactories)
                {
                if (String.Compare(factory.ReportTemplateClass.Name, templateType, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                    IECReportMultiTemplateSupport multiTempSupport = factory as IECReportMultiTemplateSupport;
                    if (multiTempSupport != null)
                        {
                        IECReportTemplate template = multiTempSupport.EditTemplate(null);
                        if (template == null)
                            {
                            break;
                            }
                        ECReportServer.Instance.AddTemplate(template);
                        populateTemplatesInGrid(this.getSelectedTemplateType());
                        break;
                        }
                    }
                }
            }

        /// <summary>
        /// Edits a clone, so cancelling the editor leaves the stored template untouched. The server
        /// copy is updated, and if the template is attached, its dictionary entry is replaced with
        /// the edited object under the same InstanceId.
        /// </summary>
        private void buttonEditTemplate_Click(object sender, EventArgs e)
            {
            if (templatesGrid.SelectedCells.Count != 1)
                {
                return;
                }
            IECReportTemplate oldTemplate = templatesGrid.Rows[templatesGrid.SelectedCells[0].RowIndex].Tag as IECReportTemplate;
            string templateTypeName = getSelectedTemplateType().ReportTemplateClass.Name;
            foreach (IECReportTemplateFactory factory in ECReportServer.Instance.TemplateFactories)
                {
                if (String.Compare(factory.ReportTemplateClass.Name, templateTypeName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                    IECReportMultiTemplateSupport multiTempSupport = factory as IECReportMultiTemplateSupport;
                    if (multiTempSupport != null)
                        {
                        IECReportTemplate template = multiTempSupport.EditTemplate(oldTemplate.Clone() as IECReportTemplate);
                        if (template == null)
                            {
                            break;
                            }
                        ECReportServer.Instance.UpdateTemplate(template);
                        if (m_selectedTemplates.ContainsKey(template.Instance.InstanceId))
                            {
                            m_selectedTemplates.Remove(template.Instance.InstanceId);
                            m_selectedTemplates.Add(template.Instance.InstanceId, template);
                            }
                        populateTemplatesInGrid(getSelectedTemplateType());
                        break;
                        }
                    }
                }
            }

        /// <summary>
        /// After confirmation the template is deleted from the server, detached from the report if
        /// attached, and the grid is rebuilt.
        /// </summary>
        private void buttonRemoveTemplate_Click(object sender, EventArgs e)
            {
            if (templatesGrid.SelectedCells.Count != 1)
                {
                return;
                }
            IECReportTemplate template = templatesGrid.Rows[templatesGrid.SelectedCells[0].RowIndex].Tag as IECReportTemplate;
            if (template == null)
                {
                return;
                }
            string message = string.Format(CultureInfo.CurrentCulture, LocalizedStrings.AreYouSureYouWantToDelete, templatesGrid[0, templatesGrid.SelectedCells[0].RowIndex].Value.ToString());
            DialogResult result = RightToLeftAwareMessageBox.Show(message, LocalizedStrings.ConfirmTemplateDelete, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, 0);
            if (result == DialogResult.No)
                {
                return;
                }
            ECReportServer.Instance.DeleteTemplate(template);
            if (m_selectedTemplates.ContainsKey(template.Instance.InstanceId))
                {
                m_selectedTemplates.Remove(template.Instance.InstanceId);
                }
            populateTemplatesInGrid(getSelectedTemplateType());
            }

        /// <summary>
        /// The button text says which action to take. Setting bolds the selected type row and takes
        /// its attached template as default; unsetting clears the default. The text is then
        /// refreshed for the new state.
        /// </summary>
        private void button_setAsDefault_Click(object sender, EventArgs e)
            {
            if (this.button_setAsDefault.Text == LocalizedStrings.SetAsDefault)
                {
                boldSelectedRowInGrid(this.templateTypeGrid);
                setDefaultTemplate();
                }
            else
                {
                unboldSelectedRowInGrid(this.templateTypeGrid);
                m_defaultTemplate = null;
                }
            changeSetAsDefaultButtonText();
            }

        /// <summary>
        /// After attaching or detaching, the button text and the set-as-default button are
        /// refreshed so they match the new bold state.
        /// </summary>
        private void buttonAttachDetachTemplate_Click(object sender, EventArgs e)
            {
            if (this.buttonAttachDetachTemplate.Text == LocalizedStrings.Attach)
                {
                boldSelectedRowInGrid(this.templatesGrid);
                attachTemplate();
                }
            else
                {
                unboldSelectedRowInGrid(this.templatesGrid);
                this.detachAllTemplatesInGrid();
                }
            changeAttachDetachButtonText();
            enableDisableSetAsDefaultButton();
            }

        private void templatesGrid_SelectionChanged(object sender, EventArgs e)
            {
            changeAttachDetachButtonText();
            }

        /// <summary>
        /// A new type refills the template list; Add, Remove and Edit are enabled only for
        /// factories that support multiple templates.
        /// </summary>
        private void templateTypeGrid_SelectionChanged(object sender, EventArgs e)
            {
            IECReportTemplateFactory selectedTemplateType = getSelectedTemplateType();
            populateTemplatesInGrid(selectedTemplateType);
            bool addItems = (selectedTemplateType is IECReportMultiTemplateSupport);
            this.buttonAddTemplate.Enabled = addItems;
            this.buttonRemoveTemplate.Enabled = addItems;
            this.buttonEditTemplate.Enabled = addItems;
            changeSetAsDefaultButtonText();
            enableDisableSetAsDefaultButton();
            }

        /// <summary>
        /// Runs once the form loads, after the constructor has filled the type grid, so there are
        /// rows to select and bold.
        /// </summary>
        private void EditReportForm_Load(object sender, EventArgs e)
            {
            initialize_templateTypeGrid();
            }

        protected override void Dispose(bool disposing)
            {
            if (disposing && components != null)
                {
                components.Dispose();
                }
            base.Dispose(disposing);
            }

        /// <summary>
        /// Creates and lays out the controls, mostly from resources. Both grids are read-only with
        /// one column and single selection, and rows cannot be added or deleted by the user. The
        /// cancel button's DialogResult also closes the modal dialog.
        /// </summary>
        private void InitializeComponent()
            {
            this.components = new Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(EditReportForm));
            this.okButton = new Button();
            this.cancelButton = new Button();
            this.groupBox1 = new GroupBox();
            this.button_setAsDefault = new Button();
            this.templateTypeGrid = new DataGridView();
            this.templateTypeColumn = new DataGridViewTextBoxColumn();
            this.buttonAttachDetachTemplate = new Button();
            this.buttonRemoveTemplate = new Button();
            this.buttonAddTemplate = new Button();
            this.buttonEditTemplate = new Button();
            this.templatesGrid = new DataGridView();
            this.templateName = new DataGridViewTextBoxColumn();
            this.toolTipReport = new ToolTip(this.components);
            this.groupBox1.SuspendLayout();
            ((ISupportInitialize)(this.templateTypeGrid)).BeginInit();
            ((ISupportInitialize)(this.templatesGrid)).BeginInit();
            this.SuspendLayout();
            // 
            // okButton
            // 
            resources.ApplyResources(this.okButton, "okButton");
            this.okButton.Name = "okButton";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new EventHandler(this.okButton_Click);
            // 
            // cancelButton
            // 
            resources.ApplyResources(this.cancelButton, "cancelButton");
            this.cancelButton.DialogResult = DialogResult.Cancel;
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.UseVisualStyleBackColor = true;
            this.cancelButton.Click += new EventHandler(this.cancelButton_Click);
            // 
            // groupBox1
            // 
            resources.ApplyResources(this.groupBox1, "groupBox1");
            this.groupBox1.Controls.Add(this.button_setAsDefault);
            this.groupBox1.Controls.Add(this.templateTypeGrid);
            this.groupBox1.Controls.Add(this.buttonAttachDetachTemplate);
            this.groupBox1.Controls.Add(this.buttonRemoveTemplate);
            this.groupBox1.Controls.Add(this.buttonAddTemplate);
            this.groupBox1.Controls.Add(this.buttonEditTemplate);
            this.groupBox1.Controls.Add(this.templatesGrid);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.TabStop = false;
            // 
            // button_setAsDefault
            // 
            resources.ApplyResources(this.button_setAsDefault, "button_setAsDefault");
            this.button_setAsDefault.Name = "button_setAsDefault";
            this.button_setAsDefault.UseVisualStyleBackColor = true;
            this.button_setAsDefault.Click += new EventHandler(this.button_setAsDefault_Click);
            // 
            // templateTypeGrid
            // 
            this.templateTypeGrid.AllowUserToAddRows = false;
            this.templateTypeGrid.AllowUserToDeleteRows = false;
            this.templateTypeGrid.AllowUserToResizeColumns = false;
            this.templateTypeGrid.AllowUserToResizeRows = false;
            resources.ApplyResources(this.templateTypeGrid, "templateTypeGrid");
            this.templateTypeGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.templateTypeGrid.Columns.AddRange(new DataGridViewColumn[] { this.templateTypeColumn });
            this.templateTypeGrid.MultiSelect = false;
            this.templateTypeGrid.Name = "templateTypeGrid";
            this.templateTypeGrid.RowHeadersVisible = false;
            this.templateTypeGrid.RowTemplate.Height = 24;
            this.templateTypeGrid.SelectionChanged += new EventHandler(this.templateTypeGrid_SelectionChanged);
            // 
            // templateTypeColumn
            // 
            this.templateTypeColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            this.templateTypeColumn.Name = "templateTypeColumn";
            this.templateTypeColumn.ReadOnly = true;
            // 
            // buttonAttachDetachTemplate
            // 
            resources.ApplyResources(this.buttonAttachDetachTemplate, "buttonAttachDetachTemplate");
            this.buttonAttachDetachTemplate.Name = "buttonAttachDetachTemplate";
            this.buttonAttachDetachTemplate.UseVisualStyleBackColor = true;
            this.buttonAttachDetachTemplate.Click += new EventHandler(this.buttonAttachDetachTemplate_Click);
            // 
            // buttonRemoveTemplate
            // 
            resources.ApplyResources(this.buttonRemoveTemplate, "buttonRemoveTemplate");
            this.buttonRemoveTemplate.Name = "buttonRemoveTemplate";
            this.buttonRemoveTemplate.UseVisualStyleBackColor = true;
            this.buttonRemoveTemplate.Click += new EventHandler(this.buttonRemoveTemplate_Click);
            // 
            // buttonAddTemplate
            // 
            resources.ApplyResources(this.buttonAddTemplate, "buttonAddTemplate");
            this.buttonAddTemplate.Name = "buttonAddTemplate";
            this.buttonAddTemplate.UseVisualStyleBackColor = true;
            this.buttonAddTemplate.Click += new EventHandler(this.buttonAddTemplate_Click);
            // 
            // buttonEditTemplate
            // 
            resources.ApplyResources(this.buttonEditTemplate, "buttonEditTemplate");
            this.buttonEditTemplate.Name = "buttonEditTemplate";
            this.buttonEditTemplate.UseVisualStyleBackColor = true;
            this.buttonEditTemplate.Click += new EventHandler(this.buttonEditTemplate_Click);
            // 
            // templatesGrid
            // 
            this.templatesGrid.AllowUserToAddRows = false;
            this.templatesGrid.AllowUserToDeleteRows = false;
            this.templatesGrid.AllowUserToResizeColumns = false;
            this.templatesGrid.AllowUserToResizeRows = false;
            resources.ApplyResources(this.templatesGrid, "templatesGrid");
            this.templatesGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.templatesGrid.Columns.AddRange(new DataGridViewColumn[] { this.templateName });
            this.templatesGrid.MultiSelect = false;
            this.templatesGrid.Name = "templatesGrid";
            this.templatesGrid.RowHeadersVisible = false;
            this.templatesGrid.RowTemplate.Height = 24;
            this.templatesGrid.SelectionChanged += new EventHandler(this.templatesGrid_SelectionChanged);
            // 
            // templateName
            // 
            this.templateName.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill;
            this.templateName.Name = "templateName";
            this.templateName.ReadOnly = true;
            // 
            // EditReportForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = AutoScaleMode.Font;
            this.Controls.Add(this.groupBox1);
            this.Controls.Add(this.okButton);
            this.Controls.Add(this.cancelButton);
            this.FormBorderStyle = FormBorderStyle.FixedToolWindow;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EditReportForm";
            this.ShowInTaskbar = false;
            this.Load += new EventHandler(this.EditReportForm_Load);
            this.groupBox1.ResumeLayout(false);
            ((ISupportInitialize)(this.templateTypeGrid)).EndInit();
            ((ISupportInitialize)(this.templatesGrid)).EndInit();
            this.ResumeLayout(false);
            }
        }
    }
