// Stand-in for the servers that 025's feed reader and discovery client call: the feed server, the
// discovery web service (SOAP 1.1 GetUrl) and the home page that the connectivity probe opens.
// It listens on 127.0.0.1 and is reached as the HTTP proxy of the clients, so the code's URLs stay
// as they are. It answers from what it is given: the feeds by their URL, the discovery names by name.
namespace FeedServer
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Net;
    using System.Net.Sockets;
    using System.Text;
    using System.Threading;
    using System.Xml;

    public sealed class StandInServer : IDisposable
    {
        private readonly TcpListener m_listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly IDictionary<string, string> m_feeds;
        private readonly IDictionary<string, string> m_discoveryUrls;

        /// <param name="feeds">Feed documents (RSS XML) by the URL they are served at.</param>
        /// <param name="discoveryUrls">The URLs that discovery gives, by their name ("Project.Setting").</param>
        public StandInServer(IDictionary<string, string> feeds, IDictionary<string, string> discoveryUrls)
        {
            m_feeds = feeds;
            m_discoveryUrls = discoveryUrls;
            m_listener.Start();
            Thread thread = new Thread(this.Accept);
            thread.IsBackground = true;
            thread.Start();
        }

        /// <summary>The address to set as the clients' proxy.</summary>
        public Uri Address
        {
            get { return new Uri("http://127.0.0.1:" + ((IPEndPoint)m_listener.LocalEndpoint).Port + "/"); }
        }

        public void Dispose()
        {
            m_listener.Stop();
        }

        private void Accept()
        {
            try
            {
                while (true)
                {
                    TcpClient client = m_listener.AcceptTcpClient();
                    ThreadPool.QueueUserWorkItem(delegate { this.Serve(client); });
                }
            }
            catch (SocketException)
            {
            }
            catch (ObjectDisposedException)
            {
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            using (NetworkStream stream = client.GetStream())
            {
                try
                {
                    string[] requestLine = ReadLine(stream).Split(' ');
                    Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    for (string line = ReadLine(stream); line.Length > 0; line = ReadLine(stream))
                    {
                        int colon = line.IndexOf(':');
                        headers[line.Substring(0, colon).Trim()] = line.Substring(colon + 1).Trim();
                    }
                    string value;
                    if (headers.TryGetValue("Expect", out value) && value.Equals("100-continue", StringComparison.OrdinalIgnoreCase))
                    {
                        Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                    }
                    byte[] body = new byte[headers.TryGetValue("Content-Length", out value) ? int.Parse(value) : 0];
                    for (int read = 0; read < body.Length; )
                    {
                        read += stream.Read(body, read, body.Length - read);
                    }

                    // Through a proxy the target is the absolute URL; asked directly, it is a path.
                    Uri url = requestLine[1].StartsWith("/") ? new Uri(new Uri("http://" + headers["Host"]), requestLine[1]) : new Uri(requestLine[1]);
                    this.Answer(stream, requestLine[0], url, headers, body);
                }
                catch (IOException)
                {
                }
            }
        }

        private void Answer(Stream stream, string method, Uri url, Dictionary<string, string> headers, byte[] body)
        {
            string soapAction;
            if (method == "POST" && headers.TryGetValue("SOAPAction", out soapAction) && soapAction.Trim('"').EndsWith("/GetUrl"))
            {
                XmlDocument request = new XmlDocument();
                request.LoadXml(Encoding.UTF8.GetString(body));
                string name = request.GetElementsByTagName("urlName", "http://tempuri.org/")[0].InnerText;
                string found;
                m_discoveryUrls.TryGetValue(name, out found);
                string envelope =
                    "<s:Envelope xmlns:s=\"http://schemas.xmlsoap.org/soap/envelope/\"><s:Body>" +
                    "<GetUrlResponse xmlns=\"http://tempuri.org/\"><GetUrlResult>" + System.Security.SecurityElement.Escape(found ?? "") +
                    "</GetUrlResult></GetUrlResponse></s:Body></s:Envelope>";
                Respond(stream, "200 OK", "text/xml; charset=utf-8", envelope);
                return;
            }

            string feed;
            if (method == "GET" && m_feeds.TryGetValue(url.AbsoluteUri, out feed))
            {
                Respond(stream, "200 OK", "application/rss+xml; charset=utf-8", feed);
            }
            else if (method == "GET" && url.AbsolutePath == "/")
            {
                // A site's home page: what the connectivity probe opens.
                Respond(stream, "200 OK", "text/plain; charset=utf-8", "ok");
            }
            else
            {
                Respond(stream, "404 Not Found", "text/plain; charset=utf-8", "not found");
            }
        }

        private static void Respond(Stream stream, string status, string contentType, string text)
        {
            byte[] content = Encoding.UTF8.GetBytes(text);
            Write(stream, "HTTP/1.1 " + status + "\r\nContent-Type: " + contentType + "\r\nContent-Length: " + content.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(content, 0, content.Length);
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static string ReadLine(Stream stream)
        {
            StringBuilder line = new StringBuilder();
            for (int b = stream.ReadByte(); b != '\n'; b = stream.ReadByte())
            {
                if (b < 0)
                {
                    throw new IOException("connection closed");
                }
                if (b != '\r')
                {
                    line.Append((char)b);
                }
            }
            return line.ToString();
        }
    }
}
