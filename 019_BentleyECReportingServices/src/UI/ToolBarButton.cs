using System.Windows.Forms;
using Bentley.EC.AbstractUI;

namespace Bentley.EC.ReportingServices.UI
    {
    /// <summary>
    /// A tool bar button for a command item; it follows the item's Enabled state, and a click runs the item's command.
    /// </summary>
    internal class ToolBarButton : ToolStripButton
        {
        public ToolBarButton (AUICommandItem commandItem)
            {
            CommandItem = commandItem;
            Name = commandItem.CommandId;
            Text = commandItem.Label;
            ToolTipText = commandItem.ToolTip;
            Enabled = commandItem.Enabled;
            commandItem.EnabledChanged += delegate { Enabled = commandItem.Enabled; };
            }

        public AUICommandItem CommandItem { get; private set; }
        }
    }
