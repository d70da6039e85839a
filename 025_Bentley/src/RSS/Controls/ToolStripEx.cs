namespace Bentley.RSS.Controls
{
    using System.ComponentModel;
    using System.Windows.Forms;

    /// <summary>Extends the default ToolStrip so that the first click on an inactive window reaches its items.</summary>
    [ToolboxItem(true)]
    public class ToolStripEx : ToolStrip
    {
        /// <summary>Turns the activate-and-eat answer of a mouse activation into a plain activate.</summary>
        /// <param name="m">The message to be sent.</param>
        protected override void WndProc(ref Message m)
        {
            base.WndProc(ref m);

            if (m.Msg == User32Dll.WM_MOUSEACTIVATE && m.Result == (System.IntPtr)User32Dll.MA_ACTIVATEANDEAT)
            {
                m.Result = (System.IntPtr)User32Dll.MA_ACTIVATE;
            }
        }
    }
}
