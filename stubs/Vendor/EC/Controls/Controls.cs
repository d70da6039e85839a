// Stand-in for the maker's EC framework (Bentley.EC.Controls): the open-repository dialog's events that
// a plug-in's hook handler answers with its connection control, and the location control the dialog shows.
using System.Windows.Forms;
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
}
