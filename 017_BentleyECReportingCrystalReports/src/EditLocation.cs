using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Security.Permissions;
using System.Windows.Forms;
using Bentley.ECObjects.Instance;
using Bentley.ECObjects.UI;
using Bentley.ECSystem.Configuration;
using Bentley.Exceptions;
using System.IO;

namespace Bentley.EC.Reporting.CrystalReports
{
    /// <summary>
    /// User defined UI editor used in the EC Property Pane for the "File Location" property
    /// </summary>
    public class EditLocation : ECPropertyUITypeEditor
        {
        ///<inheritdoc/>
        public override object EditValue(ITypeDescriptorContext context, 
            IServiceProvider provider, 
            object value, 
            IECPropertyValue propertyValue,
            ECEnumerablePropertyDescriptor propertyDescriptor)
            {
            // Without an owning instance, the value passed in is returned unchanged and no dialog
            // is shown.
            if (propertyValue.Instance != null)
                {
                string previousFileName = string.Empty;
                //save the current file name if available
                // so that if the user does not select file we can continue to retain the previous one
                if (!propertyValue.IsNull)
                    previousFileName = propertyValue.StringValue;

                OpenFileDialog oSaveReportDialog = new OpenFileDialog ();
                oSaveReportDialog.Filter = "rpt files (*.rpt)|*.rpt";

                string directory = ConfigurationRoot.GetAppSetting("ECReportingCrystalReportTemplates");

                // Directory.Exists is false for a null or empty setting, so the dialog then opens
                // in its default folder.
                if (Directory.Exists(directory))
                    oSaveReportDialog.InitialDirectory = directory;

                oSaveReportDialog.Multiselect = false;
                oSaveReportDialog.Title = LocalizedStrings.SelectCrystalReportTemplateFileCaption;

                DialogResult result = oSaveReportDialog.ShowDialog ();
                if (result == DialogResult.OK)
                    {
                    // Since this is within the templates directory, the path will be expanded using
                    // $(ECReportingCrystalReportTemplates). If the file is stored outside of this directory, then the path
                    // will be specified as an absolute path.
                    if (!string.IsNullOrEmpty(directory) && oSaveReportDialog.FileName.StartsWith(directory, StringComparison.OrdinalIgnoreCase))
                        {
                        // With the setting "C:\Templates" and the file "C:\templates\Sub\a.rpt",
                        // the stored value is "$(ECReportingCrystalReportTemplates)\Sub\a.rpt".
                        // The prefix match ignores case, and the rest keeps its leading separator.
                        value = "$(ECReportingCrystalReportTemplates)" + oSaveReportDialog.FileName.Substring(directory.Length);
                        }
                    else
                        {
                        // Files outside the templates directory, or any file when the setting is
                        // empty, are stored as the full path from the dialog.
                        value = oSaveReportDialog.FileName;
                        }
                    }
                else
                    {
                    // A null property stays null. Otherwise the stored text is put back, so
                    // cancelling the dialog never clears a location.
                    value = propertyValue.IsNull ? null : previousFileName; //if the string was earlier null then retain the original else restore the earlier value
                    }
                }

            return value;
            }

            ///<inheritdoc/>
            public override bool GetPaintValueSupported (ITypeDescriptorContext context, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
                {
                return false;
                }

            ///<inheritdoc/>
            public override void PaintValue (PaintValueEventArgs args, IECPropertyValue propertyValue, ECEnumerablePropertyDescriptor propertyDescriptor)
                {
                }

            ///<inheritdoc/>
            [PermissionSetAttribute(SecurityAction.LinkDemand, Name="FullTrust")]
            public override UITypeEditorEditStyle GetEditStyle (ITypeDescriptorContext context)
                {
                // Modal style shows a button that opens the file dialog, rather than a drop-down.
                return UITypeEditorEditStyle.Modal;
                }
            }
    }
