using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Drawing.Design;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// UITypeEditor specific for editing Sql Server Compact database location.
    /// </summary>
    class SqlCeDataSourceEditor : UITypeEditor
    {
        /// <summary>
        /// One dialog is kept per editor instance, so its file name carries over from one edit to
        /// the next.
        /// </summary>
        OpenFileDialog ofd = new OpenFileDialog();

        /// <summary>
        /// Indicates the EditStyle of the UITypeEditor
        /// </summary>
        /// <returns>Always <see cref="UITypeEditorEditStyle.Modal"/>.</returns>
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.Modal;
        }

        /// <summary>
        /// Edits the specified value using the editor style indicated by the <see cref="M:System.Drawing.Design.UITypeEditor.GetEditStyle(System.ComponentModel.ITypeDescriptorContext)">GetEditStyle</see> method.
        /// </summary>
        /// <param name="context">An <see cref="T:System.ComponentModel.ITypeDescriptorContext"></see> that can be used to gain additional context information.</param>
        /// <param name="provider">An <see cref="T:System.IServiceProvider"></see> that this editor can use to obtain services.</param>
        /// <param name="value">The object to edit.</param>
        /// <returns>The new value of the object. If the value of the object has not changed, this should return the same object it was passed.</returns>
        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // With a null value the dialog keeps the file name from its previous use.
            if (value != null)
                ofd.FileName = value.ToString();
            ofd.Filter = "Microsoft Sql Server Compact Database (*.sdf)|*.sdf|All Files|*.*";
            ofd.ShowHelp = false;
            ofd.ShowReadOnly = false;
            ofd.Title = "Select Sql Server Compact Database File";
            // Only an OK result replaces the value with the chosen path.
            if (ofd.ShowDialog() == DialogResult.OK)
                return ofd.FileName;

            // On cancel the base editor returns the incoming value, so the property keeps what it
            // had.
            return base.EditValue(context, provider, value);
        }
    }
}
