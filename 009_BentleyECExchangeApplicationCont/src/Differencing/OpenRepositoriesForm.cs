using System;
using System.Windows.Forms;
using Bentley.ECExchange.Configuration;
using Bentley.ECSystem.Repository;
using Bentley.ECSystem.Session;

namespace Bentley.ECExchangeApplication.Controls.Differencing
    {
    /// <summary>Opens the source and the target repository to compare: a plug-in and a location each.</summary>
    internal class OpenRepositoriesForm : Form
        {
        private ComboBox comboSourcePlugin, comboTargetPlugin;
        private TextBox textSourceLocation, textTargetLocation;

        public OpenRepositoriesForm ()
            {
            Label labelSource = new Label { Text = LocalizedStrings.SourceConnectionInfoLabel };
            Label labelTarget = new Label { Text = LocalizedStrings.TargetTargetConnectionInfoRoleLabel };
            comboSourcePlugin = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            comboTargetPlugin = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
            textSourceLocation = new TextBox ();
            textTargetLocation = new TextBox ();
            labelSource.SetBounds (12, 12, 100, 20);
            comboSourcePlugin.SetBounds (118, 10, 160, 21);
            textSourceLocation.SetBounds (284, 10, 160, 21);
            labelTarget.SetBounds (12, 42, 100, 20);
            comboTargetPlugin.SetBounds (118, 40, 160, 21);
            textTargetLocation.SetBounds (284, 40, 160, 21);
            foreach (string id in ExchangeConfiguration.GetConfiguration ().ECPluginRegistry.SourceIDs)
                comboSourcePlugin.Items.Add (id);
            foreach (string id in ExchangeConfiguration.GetConfiguration ().ECPluginRegistry.TargetIDs)
                comboTargetPlugin.Items.Add (id);
            if (comboSourcePlugin.Items.Count > 0) comboSourcePlugin.SelectedIndex = 0;
            if (comboTargetPlugin.Items.Count > 0) comboTargetPlugin.SelectedIndex = 0;
            Button ok = new Button { Text = "OK" };
            ok.SetBounds (288, 72, 75, 25);
            ok.Click += buttonOK_Click;
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cancel.SetBounds (369, 72, 75, 25);
            ClientSize = new System.Drawing.Size (456, 109);
            Controls.AddRange (new Control[] { labelSource, comboSourcePlugin, textSourceLocation, labelTarget, comboTargetPlugin, textTargetLocation, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            }

        public ECSession Session { get; set; }
        public RepositoryConnection SourceConnection { get; private set; }
        public RepositoryConnection TargetConnection { get; private set; }

        private RepositoryConnection Open (ComboBox plugin, TextBox location)
            {
            RepositoryIdentifier identifier = new RepositoryIdentifier ((string)plugin.SelectedItem, location.Text, null, "", "");
            return RepositoryConnectionServiceFactory.GetService ().Open (Session, identifier, new ConnectionInfo (), null);
            }

        private void buttonOK_Click (object sender, EventArgs e)
            {
            try
                {
                SourceConnection = Open (comboSourcePlugin, textSourceLocation);
                TargetConnection = Open (comboTargetPlugin, textTargetLocation);
                DialogResult = DialogResult.OK;
                }
            catch (Exception ex)
                {
                RepositoryConnectionServiceFactory.GetService ().Close (SourceConnection, null);
                SourceConnection = null;
                UIHelper.ShowError (ex.Message);
                }
            }
        }
    }
