using System;
using System.Reflection;
using System.Windows.Forms;
using LicenceServer;
using Zaldarix;
using Zaldarix.welrodex;

namespace Examples
{
    /// <summary>
    /// 012: starts the refusing licence-server stand-in on 127.0.0.1, logs in through the login form
    /// (filled from the arguments), then logs out, pings, submits a token and resets.
    /// Arguments: [account] [login] [password] [application] [token]
    /// </summary>
    public static class Part012
    {
        public static int Run(string[] args)
        {
            string account = args.Length > 0 ? args[0] : "acme";
            string login = args.Length > 1 ? args[1] : "jdoe";
            string password = args.Length > 2 ? args[2] : "secret";
            string application = args.Length > 3 ? args[3] : "gINT";
            string token = args.Length > 4 ? args[4] : "T0KEN";

            using (RefusingLicenceServer server = new RefusingLicenceServer())
            {
                string url = server.Start();
                Console.WriteLine("licence server stand-in: " + url);

                Welrodex welrodex = new Welrodex();
                welrodex.statusUpdated += (status, msg) => Console.WriteLine("status event: " + status + " (" + (Welrodex.WelrodexStatus)status + ") " + msg.Trim());
                welrodex.setApplication(application);
                welrodex.setLicenseServer(url);

                Timer user = AnswerDialogs(account, login, password);
                bool ok = welrodex.login();
                Console.WriteLine("login() returned " + ok + "; getLoginError() = " + welrodex.getLoginError() + "; getMessage() = " + welrodex.getMessage());
                Console.WriteLine("getAccount() = " + welrodex.getAccount() + "; getLogin() = " + welrodex.getLogin());

                welrodex.logout();
                Report("logout()", welrodex);

                // The ping runs on the session's clock once logged in; the refused login starts no
                // clock, so the example calls the ping behind it.
                typeof(Welrodex).GetMethod("requestPing", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(welrodex, null);
                Report("ping", welrodex);

                welrodex.submitToken(token);
                Report("submitToken()", welrodex);

                welrodex.reset();
                Console.WriteLine("reset() done; getAccount() = '" + welrodex.getAccount() + "', getLogin() = '" + welrodex.getLogin() + "'");
                user.Dispose();

                Console.WriteLine("requests the server received:");
                foreach (string request in server.Requests)
                {
                    Console.WriteLine("  " + request.Replace("password=" + password, "password=******"));
                }
            }
            return 0;
        }

        static void Report(string call, Welrodex welrodex)
        {
            Console.WriteLine(call + " done; getStatus() = " + welrodex.getStatus() + "; getLoginError() = " + welrodex.getLoginError() + "; getMessage() = " + welrodex.getMessage());
        }

        /// <summary>
        /// Plays the user: fills the login form and presses OK, and closes the message boxes the
        /// code shows, printing their captions.
        /// </summary>
        static Timer AnswerDialogs(string account, string login, string password)
        {
            Timer timer = new Timer { Interval = 1000 };
            timer.Tick += delegate
            {
                foreach (Form form in Application.OpenForms)
                {
                    if (form is LoginForm)
                    {
                        if (form.Controls["accountTextBox"].Text != account)
                        {
                            form.Controls["accountTextBox"].Text = account;
                            form.Controls["loginTextBox"].Text = login;
                            form.Controls["passwordTextBox"].Text = password;
                        }
                        else
                        {
                            Console.WriteLine("login form: OK pressed");
                            ((Button)form.Controls["okButton"]).PerformClick();
                        }
                        return;
                    }
                    if (form.Modal)
                    {
                        Console.WriteLine("message box closed: " + form.Text + " " + MessageOf(form));
                        form.Close();
                        return;
                    }
                }
            };
            timer.Start();
            return timer;
        }

        /// <summary>The text of a message box (Mono's MessageBox form keeps it in msgbox_text).</summary>
        static string MessageOf(Form box)
        {
            FieldInfo text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            return text == null ? "" : (string)text.GetValue(box);
        }
    }
}
