using System.Reflection;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>The program's name and version.</summary>
    internal class AboutForm : Form
        {
        public AboutForm ()
            {
            Assembly assembly = Assembly.GetEntryAssembly () ?? Assembly.GetExecutingAssembly ();
            Label label = new Label { Text = assembly.GetName ().Name + "\n" + assembly.GetName ().Version, AutoSize = false };
            label.SetBounds (12, 12, 300, 40);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.SetBounds (237, 60, 75, 25);
            ClientSize = new System.Drawing.Size (324, 97);
            Controls.Add (label);
            Controls.Add (ok);
            AcceptButton = CancelButton = ok;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = "About";
            }

        public void ShowAbout (IWin32Window owner)
            {
            ShowDialog (owner);
            }
        }
    }
