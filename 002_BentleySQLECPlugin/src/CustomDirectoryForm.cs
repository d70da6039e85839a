using System;
using System.Windows.Forms;
using Bentley.EC.SchemaMapping;

namespace Bentley.SQLECPlugin
    {
    /// <summary>
    /// Edits the custom mapping folders that the mapping manager searches besides ECSCHEMA_PATH: lists them,
    /// adds a folder picked in a folder browser, removes the selected one.
    /// </summary>
    public class CustomDirectoryForm : Form
        {
        private readonly ListBox listBoxPaths = new ListBox ();
        private readonly Button buttonAdd = new Button ();
        private readonly Button buttonRemove = new Button ();
        private readonly Button buttonOK = new Button ();

        public CustomDirectoryForm ()
            {
            Text = "Custom mapping folders";
            ClientSize = new System.Drawing.Size (460, 240);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MinimizeBox = MaximizeBox = false;
            StartPosition = FormStartPosition.CenterParent;
            listBoxPaths.SetBounds (12, 12, 340, 216);
            buttonAdd.SetBounds (364, 12, 84, 25);
            buttonAdd.Text = "Add...";
            buttonAdd.Click += buttonAdd_Click;
            buttonRemove.SetBounds (364, 43, 84, 25);
            buttonRemove.Text = "Remove";
            buttonRemove.Click += buttonRemove_Click;
            buttonOK.SetBounds (364, 203, 84, 25);
            buttonOK.Text = "OK";
            buttonOK.DialogResult = DialogResult.OK;
            AcceptButton = buttonOK;
            Controls.AddRange (new Control[] { listBoxPaths, buttonAdd, buttonRemove, buttonOK });
            FillPaths ();
            }

        private void FillPaths ()
            {
            listBoxPaths.Items.Clear ();
            listBoxPaths.Items.AddRange (MappingManager.Instance.GetCustomMappingPaths ());
            }

        private void buttonAdd_Click (object sender, EventArgs e)
            {
            using (FolderBrowserDialog dialog = new FolderBrowserDialog ())
                {
                if (dialog.ShowDialog (this) != DialogResult.OK)
                    return;
                MappingManager.Instance.AddCustomMappingPath (dialog.SelectedPath);
                }
            FillPaths ();
            }

        private void buttonRemove_Click (object sender, EventArgs e)
            {
            if (listBoxPaths.SelectedItem == null)
                return;
            MappingManager.Instance.RemoveCustomMappingPath ((string)listBoxPaths.SelectedItem);
            FillPaths ();
            }
        }
    }
