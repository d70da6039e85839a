// Stand-in for the maker's EC framework (Bentley.EC.Controls): the open-repository dialog, which shows the
// location above the connection control that the plug-in's hook handler hands in, and the events of its hooks.
using System.Windows.Forms;
using Bentley.ECSystem.Extensibility;
using Bentley.ECSystem.Repository;

namespace Bentley.EC.Controls
{
    /// <summary>The open-repository control's hooks: 8 asks for a plug-in's connection control, 11 for its connection info.</summary>
    public static class OpenRepositoryControlEvent
    {
        public const string APPLICATION = "Bentley.EC.Controls.OpenRepositoryControl";
        public const int RenderConnectionInfo = 8;
        public const int RetrieveConnectionInfo = 11;
    }

    public class ConnectionInfoRenderEvent
    {
        public ConnectionInfoRenderEvent(string authenticationProviderId, ConnectionInfo connection)
        {
            AuthenticationProviderID = authenticationProviderId;
            Connection = connection;
        }

        public string AuthenticationProviderID { get; private set; }
        public ConnectionInfo Connection { get; private set; }
        /// <summary>Set by the plug-in: the control the dialog shows.</summary>
        public Control Control { get; set; }
    }

    public class RetrieveConnectionInfoEvent
    {
        public RetrieveConnectionInfoEvent(string authenticationProviderId, Control control)
        {
            AuthenticationProviderID = authenticationProviderId;
            Control = control;
        }

        public string AuthenticationProviderID { get; private set; }
        public Control Control { get; private set; }
        /// <summary>Set by the plug-in: the connection info read from its control.</summary>
        public ConnectionInfo ConnectionInfo { get; set; }
    }

    /// <summary>The repository location the dialog opens.</summary>
    public class LocationUserControl : UserControl
    {
        private readonly ComboBox m_location = new ComboBox();

        public LocationUserControl()
        {
            Label label = new Label { Text = "Location:", AutoSize = true, Left = 3, Top = 6 };
            m_location.SetBounds(70, 3, 400, 21);
            m_location.Anchor = AnchorStyles.Left | AnchorStyles.Right | AnchorStyles.Top;
            Controls.Add(label);
            Controls.Add(m_location);
            Height = 28;
        }

        public ComboBox LocationCombo
        {
            get { return m_location; }
        }
    }

    /// <summary>
    /// The framework's open-repository dialog for one plug-in: the location on top, the plug-in's connection
    /// control (hook 8) below it; OK reads the connection info back from the control (hook 11).
    /// </summary>
    public class OpenRepositoryDialog : Form
    {
        private readonly string m_ecPluginId;
        private readonly LocationUserControl m_location = new LocationUserControl { Dock = DockStyle.Fill };
        private readonly Panel m_connectionPanel = new Panel { Dock = DockStyle.Fill };

        public OpenRepositoryDialog(string ecPluginId, ConnectionInfo connectionInfo)
        {
            m_ecPluginId = ecPluginId;
            Text = "Open repository";
            ClientSize = new System.Drawing.Size(500, 440);
            TableLayoutPanel layout = new TableLayoutPanel { Dock = DockStyle.Fill, RowCount = 3, ColumnCount = 1 };
            layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 34));
            layout.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 36));
            Panel locationPanel = new Panel { Dock = DockStyle.Fill };
            locationPanel.Controls.Add(m_location);
            FlowLayoutPanel buttons = new FlowLayoutPanel { Dock = DockStyle.Fill, FlowDirection = FlowDirection.RightToLeft };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            Button ok = new Button { Text = "OK" };
            ok.Click += (sender, e) => { if (RetrieveConnectionInfo()) DialogResult = DialogResult.OK; };
            buttons.Controls.Add(cancel);
            buttons.Controls.Add(ok);
            layout.Controls.Add(locationPanel, 0, 0);
            layout.Controls.Add(m_connectionPanel, 0, 1);
            layout.Controls.Add(buttons, 0, 2);
            Controls.Add(layout);
            AcceptButton = ok;
            CancelButton = cancel;

            ConnectionInfoRenderEvent render = new ConnectionInfoRenderEvent(ecPluginId, connectionInfo);
            if (EventHookManager.RaiseEvent(OpenRepositoryControlEvent.APPLICATION, OpenRepositoryControlEvent.RenderConnectionInfo, render) && render.Control != null)
                m_connectionPanel.Controls.Add(render.Control);
        }

        /// <summary>The plug-in's connection control, or null when no handler gave one.</summary>
        public Control ConnectionControl
        {
            get { return m_connectionPanel.Controls.Count > 0 ? m_connectionPanel.Controls[0] : null; }
        }

        public string Location
        {
            get { return m_location.LocationCombo.Text; }
            set { m_location.LocationCombo.Text = value; }
        }

        /// <summary>The connection info read back from the plug-in's control when OK was pressed.</summary>
        public ConnectionInfo ConnectionInfo { get; private set; }

        public bool RetrieveConnectionInfo()
        {
            RetrieveConnectionInfoEvent retrieve = new RetrieveConnectionInfoEvent(m_ecPluginId, ConnectionControl);
            if (!EventHookManager.RaiseEvent(OpenRepositoryControlEvent.APPLICATION, OpenRepositoryControlEvent.RetrieveConnectionInfo, retrieve))
                return false;
            ConnectionInfo = retrieve.ConnectionInfo;
            return ConnectionInfo != null;
        }
    }
}
