using System;
using System.Windows.Forms;

namespace Zaldarix.welrodex
{
    /// <summary>
    /// Shows the licence server's page and collects the extra fields ("e2p") it asks for after a
    /// login; Welrodex.login() adds a label, a spec label and a combo box per field below the page.
    /// </summary>
    public partial class E2pForm : Form
    {
        public E2pForm()
        {
            InitializeComponent();
        }

        public void setVersion(String version)
        {
            versionLabel.Text = version;
        }

        public void setServer(String server)
        {
            serverLabel.Text = server;
        }

        public void navigate(String url)
        {
            webBrowser.Navigate(url);
        }
    }
}
