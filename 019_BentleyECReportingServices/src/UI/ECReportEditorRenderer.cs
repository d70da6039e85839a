using System.Windows.Forms;

using Bentley.ECSystem.Session;
using Bentley.EC.Controls;
using Bentley.EC.Presentation.Navigation;
using Bentley.EC.Presentation.View;

using Bentley.UI.Controls;
using Bentley.Collections;

namespace Bentley.EC.ReportingServices.UI
    {
    /// @nodoc

    class ECReportEditorRenderer : IContentGroupRenderer
        {
        /// <summary>
        /// The renderer claims exactly one display type, and index 0 is compared below.
        /// </summary>
        private string[] _displayTypes = new string[] { "ReportingServices.ECReportInstanceEditor" };

        /// <summary>
        /// Creates the report instance editor and adds it to the content panel
        /// </summary>
        /// <param name="session"></param>
        /// <param name="navNode"></param>
        /// <param name="group"></param>
        /// <param name="mainControl"></param>
        /// <param name="contentPanel"></param>
        /// <param name="extendedParameters"></param>
        void IContentGroupRenderer.DisplayContentGroup(ECSession session, NavNode navNode, ContentGroup group, ContentControl mainControl, Panel contentPanel, IExtendedParameters extendedParameters)
            {
            // A null group renders nothing.
            if (null == group)
                return;

            // Other display types are ignored. The comparison is an ordinal string equality.
            if (group.DisplayType == this._displayTypes[0])
                {
                //Any standard window controls - we just stick in the panel here: 
                ECReportInstanceEditor editor = new ECReportInstanceEditor(navNode, group, extendedParameters);
                // Layout is suspended while the editor is docked and added; ResumeLayout() then
                // performs the pending layout once.
                contentPanel.SuspendLayout();
                editor.Dock = DockStyle.Fill;
                contentPanel.Controls.Add(editor);
                contentPanel.ResumeLayout();
                contentPanel.BorderStyle = BorderStyle.None;
                }
            }
        string[] IContentGroupRenderer.DisplayTypes
            {
            get
                {
                return _displayTypes;
                }
            }
        }
    }
