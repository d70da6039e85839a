using System.Windows.Forms;

namespace LogCollector
    {
    /// <summary>
    /// Message box shown over its owner window, titled with the program's name.
    /// </summary>
    public static class MessageBoxEx
        {
        public static DialogResult Show (IWin32Window owner, string text)
            {
            return MessageBox.Show(owner, text, "LogCollector");
            }
        }
    }
