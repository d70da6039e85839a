using System;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>The exchange program's start: its main window.</summary>
    internal static class Program
        {
        [STAThread]
        private static void Main ()
            {
            Application.EnableVisualStyles ();
            Application.SetCompatibleTextRenderingDefault (false);
            Application.Run (new MainForm ());
            }
        }
    }
