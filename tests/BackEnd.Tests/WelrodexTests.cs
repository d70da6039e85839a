using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using LicenceServer;
using Xunit;
using Zaldarix;
using Zaldarix.welrodex;

namespace BackEnd.Tests
{
    [Collection("WinForms")] // forms on two test threads at once crash libgdiplus (pango)
    public class WelrodexTests
    {
        /// <summary>Plays the user on this thread: fills the login form and presses OK, closes message boxes.</summary>
        static Timer AnswerDialogs(string account, string login, string password)
        {
            Timer timer = new Timer { Interval = 100 };
            timer.Tick += delegate
            {
                Form[] forms;
                try { forms = Application.OpenForms.Cast<Form>().Where(f => !f.InvokeRequired).ToArray(); }
                catch (InvalidOperationException) { return; } // another test's form came or went
                foreach (Form form in forms)
                {
                    if (form is LoginForm)
                    {
                        form.Controls["accountTextBox"].Text = account;
                        form.Controls["loginTextBox"].Text = login;
                        form.Controls["passwordTextBox"].Text = password;
                        ((Button)form.Controls["okButton"]).PerformClick();
                    }
                    else if (form.Modal)
                    {
                        form.Close();
                    }
                }
            };
            timer.Start();
            return timer;
        }

        static Welrodex Client(string server, List<int> events)
        {
            Welrodex welrodex = new Welrodex();
            welrodex.statusUpdated += (status, msg) => events.Add(status);
            welrodex.setApplication("gINT");
            welrodex.setLicenseServer(server);
            return welrodex;
        }

        [Fact]
        public void LoginIsRefusedWithTheServersCodeAndMessage()
        {
            using (RefusingLicenceServer server = new RefusingLicenceServer())
            using (AnswerDialogs("acme", "jdoe", "secret"))
            {
                List<int> events = new List<int>();
                Welrodex welrodex = Client(server.Start(), events);

                Assert.False(welrodex.login());

                Assert.Equal(RefusingLicenceServer.RefusedCode, welrodex.getLoginError());
                Assert.Equal("The login request of jdoe for gINT is refused: this server grants no licence.", welrodex.getMessage());
                Assert.Equal(new[] { (int)Welrodex.WelrodexStatus.LOGIN_FAIL }, events);
                Assert.Equal("acme", welrodex.getAccount());
                string request = server.Requests.Single();
                Assert.Contains("action=login&", request);
                Assert.Contains("&application=gINT&account=acme&login=jdoe&password=secret&", request);
            }
        }

        [Fact]
        public void LogoutPingAndTokenReachTheServerAndReportTheirStatus()
        {
            using (RefusingLicenceServer server = new RefusingLicenceServer())
            using (AnswerDialogs("acme", "jdoe", "secret"))
            {
                List<int> events = new List<int>();
                Welrodex welrodex = Client(server.Start(), events);

                welrodex.logout();
                // The ping runs on the clock a successful login starts; call it behind the licence check.
                typeof(Welrodex).GetMethod("requestPing", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(welrodex, null);
                welrodex.submitToken("T0KEN");

                Assert.Equal(new[] { "logout", "ping", "token" },
                    server.Requests.Select(r => r.Split('&').First(p => p.StartsWith("action=")).Substring(7)));
                Assert.Contains("&token=T0KEN&", server.Requests.Last());
                Assert.Equal(new[] { Welrodex.WelrodexStatus.LOGOUT_FAIL, Welrodex.WelrodexStatus.LOGOUT_SUCCESS,
                    Welrodex.WelrodexStatus.PING_FAIL_EXPIRED, Welrodex.WelrodexStatus.TOKEN_SUCCESS }.Select(s => (int)s),
                    events);
                Assert.Equal("false", welrodex.getStatus());
            }
        }

        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void LoginWithoutAServerFailsWithAMessageAndNoStatus(bool serverSet)
        {
            string address = null;
            if (serverSet)
            {
                using (RefusingLicenceServer stopped = new RefusingLicenceServer())
                {
                    address = stopped.Start(); // nothing listens there once disposed
                }
            }
            using (AnswerDialogs("acme", "jdoe", "secret"))
            {
                List<int> events = new List<int>();
                Welrodex welrodex = Client(address, events);

                Assert.False(welrodex.login());

                Assert.StartsWith("Unable to login to Welrodex license server: ", welrodex.getMessage());
                Assert.Equal(0, welrodex.getLoginError());
                Assert.Empty(events);
            }
        }
    }
}
