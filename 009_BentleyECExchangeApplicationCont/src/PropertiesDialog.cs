using System.Drawing;
using System.Windows.Forms;

namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>The name (read only) and the description of an item, with its icon.</summary>
    internal class PropertiesDialog : Form
        {
        private TextBox textDescription;

        public PropertiesDialog (string name, string description, Bitmap image)
            {
            PictureBox picture = new PictureBox { Image = image, SizeMode = PictureBoxSizeMode.CenterImage };
            picture.SetBounds (12, 12, 32, 32);
            TextBox textName = new TextBox { Text = name, ReadOnly = true };
            textName.SetBounds (52, 18, 260, 20);
            textDescription = new TextBox { Text = description, Multiline = true, ScrollBars = ScrollBars.Vertical };
            textDescription.SetBounds (12, 52, 300, 100);
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            ok.SetBounds (156, 162, 75, 25);
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds (237, 162, 75, 25);
            ClientSize = new Size (324, 199);
            Controls.AddRange (new Control[] { picture, textName, textDescription, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            Text = name;
            }

        public string ItemDescription
            {
            get { return textDescription.Text; }
            set { textDescription.Text = value; }
            }
        }
    }
