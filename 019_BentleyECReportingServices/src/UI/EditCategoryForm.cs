/*
 * Modal dialog that edits a report category's name and display label. The constructor copies only
 * those two values into a fresh instance and shows that copy in an EC property pane, so edits stay
 * off the real category until OK. OK rejects a missing or empty value in either field and keeps
 * the dialog open, otherwise it writes both values back to the category's own instance.
 * EditCategory shows the dialog and returns the category only after a successful OK, and null
 * otherwise.
 */
using System;
using System.Windows.Forms;

using Bentley.EC.ReportingServices.Properties;
using Bentley.ECObjects;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.Schema;
using Bentley.ECObjects.Schema.ObjectSupport;
using Bentley.ECObjects.Schema.ObjectSupport.VisibilityHints;
using Bentley.ECObjects.UI;

namespace Bentley.EC.ReportingServices.UI
    {
    public class EditCategoryForm : Form
        {
        /// <summary>
        /// The category being edited; Cancel sets it to null.
        /// </summary>
        private IECReportCategory m_ecCategory;
        private ECPropertyPane m_propertyPane;
        /// <summary>
        /// Set only after both required fields pass validation, and it alone decides what
        /// EditCategory returns.
        /// </summary>
        private bool okClicked;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Button okButton;
        private System.Windows.Forms.Button cancelButton;

        #region Constructors

        public EditCategoryForm (IECReportCategory category, string captionTitle)
            {
            InitializeComponent();
            // This sets the caption to the new-category text, but the caption is replaced later in
            // the constructor, so the form always shows captionTitle.
            setLocalizedStringDesignerValues();

            IECSchema ecSchema = ECReportServer.Instance.ReportSchema;
            ((IECCustomAttributeContainer)ecSchema ["REPORT_CATEGORY"]).SetCustomAttribute (ECPropertyPane.CreateCategory ("Catalog Info", "Catalog Info", "", 400000));

            m_ecCategory = category;
            // Editing a detached copy means closing or cancelling leaves the real category
            // instance unchanged.
            IECInstance instanceSource = CopyInstance (m_ecCategory.Instance);

            ECInstanceList editingInstances = new ECInstanceList();
            editingInstances.Add (instanceSource);
            // The pane takes a set of instance lists; here one list holding one instance, which
            // okButton_Click reads back as [0][0].
            ECInstanceListSet instances = new ECInstanceListSet();
            instances.Add (editingInstances);
            m_propertyPane = new ECPropertyPane (instances, null, null, "", true, true, true, "", 200);
            m_propertyPane.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            m_propertyPane.Location = new System.Drawing.Point (12, 10);
            // Width follows the form, 32 pixels narrower; for a 400-pixel-wide form the pane is
            // 368 wide, with a fixed height of 100.
            m_propertyPane.Size = new System.Drawing.Size (this.Size.Width - 32, 100);
            m_propertyPane.GroupPanels.First.Header.Enabled = false;

            Controls.Add (m_propertyPane);
            // Puts initial focus on the name field of the copied instance's class.
            m_propertyPane.SelectProperty (instanceSource.ClassDefinition.Name, "CATEGORY_NAME");

            this.Text = captionTitle;
            }

        #endregion Constructors

        #region Implementation

        /// <summary>
        /// Only CATEGORY_NAME and DISPLAY_LABEL are copied; a null source value leaves the new
        /// property unset.
        /// </summary>
        private static IECInstance CopyInstance (IECInstance instance)
            {
            // create a new instance
            IECInstance newInstance = instance.ClassDefinition.CreateInstance();

            // set the new instance id to the instance id of the ec instance,
            // this allows us to update the ec instance through the newinstance
            newInstance.InstanceId = instance.InstanceId;

            IECPropertyValue v = instance ["CATEGORY_NAME"];
            if (!v.IsNull)
                newInstance ["CATEGORY_NAME"].StringValue = v.StringValue;

            v = instance ["DISPLAY_LABEL"];
            if (!v.IsNull)
                newInstance ["DISPLAY_LABEL"].StringValue = v.StringValue;

            return newInstance;
            }

        /// <summary>
        /// Blocks until the dialog closes; closing by the window's close box leaves okClicked false
        /// and so also returns null.
        /// </summary>
        public IECReportCategory EditCategory()
            {
            ShowDialog();
            return okClicked ? m_ecCategory : null;
            }

        private void okButton_Click (object sender, EventArgs e)
            {
            IECInstance instance = m_propertyPane.InstanceListSet [0] [0];

            IECPropertyValue v = instance ["CATEGORY_NAME"];
            // okButton's DialogResult is OK, which would close the dialog; resetting it to None
            // keeps the form open so the user can fill the field in.
            if (v.IsNull || 0 == v.StringValue.Length)
                {
                MessageBox.Show (string.Format (System.Globalization.CultureInfo.CurrentCulture, LocalizedStrings.EditCategoryFormRequiredField, v.Property.DisplayLabel), this.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                DialogResult = DialogResult.None;
                return;
                }

            v = instance ["DISPLAY_LABEL"];
            if (v.IsNull || 0 == v.StringValue.Length)
                {
                MessageBox.Show (string.Format (System.Globalization.CultureInfo.CurrentCulture, LocalizedStrings.EditCategoryFormRequiredField, v.Property.DisplayLabel), this.Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0);
                DialogResult = DialogResult.None;
                return;
                }
            // The name comes from the pane instance while v now holds DISPLAY_LABEL, so each
            // target property gets its own field's value.
            m_ecCategory.Instance ["CATEGORY_NAME"].StringValue = instance ["CATEGORY_NAME"].StringValue;
            m_ecCategory.Instance ["DISPLAY_LABEL"].StringValue = v.StringValue;

            okClicked = true;
            Close();
            }

        private void cancelButton_Click (object sender, EventArgs e)
            {
            // EditCategory already returns null whenever okClicked is false, so clearing the field
            // here only drops the reference.
            m_ecCategory = null;
            Close();
            }

        private void setLocalizedStringDesignerValues()
            {
            okButton.Text = LocalizedStrings.OK;
            cancelButton.Text = LocalizedStrings.Cancel;
            this.Text = LocalizedStrings.CreateNewCategory;
            }

        #endregion Implementation

        protected override void Dispose (bool disposing)
            {
            if (disposing && (components != null))
                {
                components.Dispose();
                }

            base.Dispose (disposing);
            }

        private void InitializeComponent()
            {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager (typeof (EditCategoryForm));
            this.okButton = new System.Windows.Forms.Button();
            this.cancelButton = new System.Windows.Forms.Button();
            this.SuspendLayout();
            //
            // okButton
            //
            resources.ApplyResources (this.okButton, "okButton");
            this.okButton.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.okButton.Name = "okButton";
            this.okButton.UseVisualStyleBackColor = true;
            this.okButton.Click += new System.EventHandler (this.okButton_Click);
            //
            // cancelButton
            //
            resources.ApplyResources (this.cancelButton, "cancelButton");
            this.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cancelButton.Name = "cancelButton";
            this.cancelButton.UseVisualStyleBackColor = true;
            this.cancelButton.Click += new System.EventHandler (this.cancelButton_Click);
            //
            // EditCategoryForm
            //
            resources.ApplyResources (this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add (this.cancelButton);
            this.Controls.Add (this.okButton);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "EditCategoryForm";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.ResumeLayout (false);
            }
        }
    }
