namespace Bentley.RSS
{
    using System;
    using System.Windows.Forms;

    /// <summary>
    /// The reader control for hosts with no settings page of their own: its settings button opens
    /// the subscription settings in a window, and saving them reads the feeds again.
    /// </summary>
    public class RssReaderUserControl : RssReader
    {
        protected override void SettingsButton_Click(object sender, EventArgs e)
        {
            using (Form settingsForm = new Form())
            {
                RssSettingsControls settings = new RssSettingsControls();
                settings.Dock = DockStyle.Fill;
                settingsForm.Text = settings.Text;
                settingsForm.Size = settings.Size;
                settingsForm.StartPosition = FormStartPosition.CenterParent;
                settingsForm.Controls.Add(settings);
                settings.Initialize();
                settings.CloseButtonClicked += delegate { settingsForm.Close(); };
                settings.UpateButtonClicked += delegate
                {
                    settingsForm.Close();
                    this.ReadRssFeedsAsync();
                };
                settingsForm.ShowDialog(this);
            }
        }
    }
}
