// Stand-in for the licence server of 012 (Zaldarix.Welrodex), which can't be had: a small HTTP
// server on 127.0.0.1 that speaks the OndemandService requests Welrodex sends
// (/app?service=OndemandService&version=2_0&action=login|logout|ping|e2p|token&...) and answers with
// the XML elements Welrodex reads by tag name. It always refuses: <success> is never "true", and it
// never sends a session, an upgrade action or a download address.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Security;
using System.Text;
using System.Threading;

namespace LicenceServer
{
    public class RefusingLicenceServer : IDisposable
    {
        /// <summary>error_code of a known request (refused).</summary>
        public const int RefusedCode = 1;
        /// <summary>error_code of a request that is not an OndemandService 2_0 action.</summary>
        public const int BadRequestCode = 2;

        static readonly string[] Actions = { "login", "logout", "ping", "e2p", "token" };

        readonly HttpListener listener = new HttpListener();
        readonly List<string> requests = new List<string>();
        Thread thread;

        /// <summary>The path and query of each request received, in order.</summary>
        public IList<string> Requests { get { lock (requests) return requests.ToArray(); } }

        /// <summary>Starts listening on a free port of 127.0.0.1 and returns the server's address (to hand to
        /// Welrodex.setLicenseServer, e.g. http://127.0.0.1:PORT).</summary>
        public string Start()
        {
            TcpListener probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            string url = "http://127.0.0.1:" + port;
            listener.Prefixes.Add(url + "/");
            listener.Start();
            thread = new Thread(Serve) { IsBackground = true };
            thread.Start();
            return url;
        }

        void Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = listener.GetContext();
                }
                catch (Exception)
                {
                    return; // stopped
                }
                lock (requests) requests.Add(context.Request.Url.PathAndQuery);
                byte[] body = Encoding.UTF8.GetBytes(Answer(context.Request));
                context.Response.ContentType = "text/xml";
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        static string Answer(HttpListenerRequest request)
        {
            string action = request.QueryString["action"];
            if (request.Url.AbsolutePath != "/app" || request.QueryString["service"] != "OndemandService"
                || request.QueryString["version"] != "2_0" || Array.IndexOf(Actions, action) < 0)
            {
                return Refusal(BadRequestCode, "Unknown request: " + request.Url.PathAndQuery);
            }
            string[] logins = request.QueryString.GetValues("login"); // login sends it twice
            string who = logins == null ? null : logins[0];
            string app = request.QueryString["application"];
            return Refusal(RefusedCode, "The " + action + " request" + (string.IsNullOrEmpty(who) ? "" : " of " + who)
                + (string.IsNullOrEmpty(app) ? "" : " for " + app) + " is refused: this server grants no licence.");
        }

        static string Refusal(int code, string message)
        {
            return "<?xml version=\"1.0\" encoding=\"UTF-8\"?><response><success>false</success><error_code>" + code
                + "</error_code><message>" + SecurityElement.Escape(message) + "</message></response>";
        }

        public void Stop()
        {
            if (listener.IsListening)
            {
                listener.Stop();
            }
            listener.Close();
        }

        public void Dispose()
        {
            Stop();
        }
    }
}
