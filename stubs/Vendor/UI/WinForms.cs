// Stand-in for the maker's UI and general libraries (Bentley.UI.Controls.WinForms, Bentley.General,
// Bentley.Exceptions' handling policy): a message box that honours the right-to-left reading order,
// the standard per-user folder, the icon reader, and the handling policy that logs a caught exception.
using System;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace Bentley.UI.Controls.WinForms
{
    public static class RightToLeftAwareMessageBox
    {
        private static MessageBoxOptions ReadingOrder(MessageBoxOptions options)
        {
            return System.Globalization.CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft
                ? options | MessageBoxOptions.RtlReading | MessageBoxOptions.RightAlign : options;
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon)
        {
            return Show(text, caption, buttons, icon, MessageBoxDefaultButton.Button1, 0);
        }

        public static DialogResult Show(IWin32Window owner, string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton, MessageBoxOptions options)
        {
            return MessageBox.Show(owner, text, caption, buttons, icon, defaultButton, ReadingOrder(options));
        }

        public static DialogResult Show(string text, string caption, MessageBoxButtons buttons, MessageBoxIcon icon, MessageBoxDefaultButton defaultButton, MessageBoxOptions options)
        {
            return MessageBox.Show(text, caption, buttons, icon, defaultButton, ReadingOrder(options));
        }
    }
}

namespace Bentley.UI.Controls.WinForms
{
    /// <summary>A small window that tells the user to wait while work runs on the UI thread.</summary>
    public static class WaitForm
    {
        private static Form s_form;

        public static void ShowForm(string caption, string message)
        {
            CloseForm();
            s_form = new Form();
            s_form.Text = caption;
            s_form.FormBorderStyle = FormBorderStyle.FixedDialog;
            s_form.StartPosition = FormStartPosition.CenterScreen;
            s_form.ClientSize = new Size(320, 60);
            Label label = new Label();
            label.Text = message;
            label.Dock = DockStyle.Fill;
            label.TextAlign = ContentAlignment.MiddleCenter;
            s_form.Controls.Add(label);
            s_form.Show();
            s_form.Refresh();
        }

        public static void CloseForm()
        {
            if (s_form != null)
            {
                s_form.Close();
                s_form.Dispose();
                s_form = null;
            }
        }
    }
}

namespace Bentley.General.Switchboard
{
    public static class StandardFileLocations
    {
        /// <summary>The user's local application-data folder.</summary>
        public static string LocalUserApplicationDataPath
        {
            get { return Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData); }
        }
    }
}

namespace Bentley.General
{
    /// <summary>Reads the icon of a given size from an .ico stream.</summary>
    public class IconExtractionHelper
    {
        private readonly Stream m_stream;

        public IconExtractionHelper(Stream stream)
        {
            m_stream = stream;
        }

        public Icon GetIcon(Size size, int bitDepth)
        {
            m_stream.Position = 0;
            return new Icon(m_stream, size);
        }
    }
}

namespace Bentley.Exceptions
{
    public static class HandlingPolicy
    {
        public static class Names
        {
            public const string LastChance = "LastChance";
        }

        /// <summary>Logs an exception caught under the named policy.</summary>
        public static void Apply(string context, Exception exception, string policyName)
        {
            System.Diagnostics.Trace.TraceWarning(context + " (" + policyName + "): " + exception);
        }

        /// <summary>Logs an exception that the caller has caught and handles itself.</summary>
        public static void Apply(Exception exception)
        {
            System.Diagnostics.Trace.TraceWarning(exception.ToString());
        }
    }
}

namespace Bentley.UI.Controls.WinForms
{
    /// <summary>A tab control whose pages the user can close (here: a plain tab control).</summary>
    public class TabControlCloseable : TabControl
    {
    }
}
