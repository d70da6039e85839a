using System;
using System.Windows.Forms;

namespace Zaldarix.welrodex
{
    /// <summary>
    /// Asks for the account, login and password that Welrodex.login() sends to the licence server.
    /// </summary>
    public partial class LoginForm : Form
    {
        public LoginForm()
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

        public void setAccountField(String account)
        {
            accountTextBox.Text = account;
        }

        public void setLoginField(String login)
        {
            loginTextBox.Text = login;
        }

        public String getAccount()
        {
            return accountTextBox.Text;
        }

        public String getLogin()
        {
            return loginTextBox.Text;
        }

        public String getPassword()
        {
            return passwordTextBox.Text;
        }
    }
}
