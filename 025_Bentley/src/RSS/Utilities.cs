using System;
using System.Net;
using System.Xml.Serialization;
using System.IO;
using System.Collections.Generic;
using System.Text;
using System.Threading;

using System.Diagnostics;

namespace Bentley.RSS
{
    /// <summary>
    /// A set of generic utility functions for Bentley RSS functionality
    /// This class contains functions to use the standard and Bentley RSS extension schema
    /// To define new schema in the future, please add new serialization and deserialization functions in this class
    /// </summary>
    public static class Utilities
    {
        static Bentley.Discovery.BUDDIClient s_buddiClent;
        

        public static string MS_DATA_PATH;
        public static string MS_SEED_PATH;

        // The file name of subscribed RSS feeds
        static readonly string RSS_FEEDS_FILENAME = "RSSFeeds.xml";
        // The file name of non-subscribed RSS feeds
        static readonly string RSS_MANIFEST_SEED_FILENAME = "RssManifestSeed.xml";

        /// <summary>
        /// These initializers run while MS_DATA_PATH is still null, so the path is just the bare
        /// file name, relative to the working directory, until SetPaths is called.
        /// </summary>
        public static string RSS_FEED_FILE = MS_DATA_PATH + RSS_FEEDS_FILENAME;
        public static string RSS_MANIFEST_SEED_FILE = MS_DATA_PATH + RSS_MANIFEST_SEED_FILENAME;
        
        private static IBentleyRSSSettingsProvider s_BentleyRSSSettingsProvider;

        /// <summary>
        /// Call before any read or write; it rebuilds both file paths with Path.Combine, so the
        /// data and seed folders may differ.
        /// </summary>
        public static void SetPaths(string rssFeedFilePath, string rssSeedFilePath)
        {
            MS_DATA_PATH = rssFeedFilePath;
            MS_SEED_PATH = rssSeedFilePath;
            RSS_FEED_FILE = Path.Combine(MS_DATA_PATH, RSS_FEEDS_FILENAME);
            RSS_MANIFEST_SEED_FILE = Path.Combine(MS_SEED_PATH, RSS_MANIFEST_SEED_FILENAME);
        }

        private static List<Outline> s_defaultFeeds = null;
        internal static List<Outline> DefaultFeeds 
        {
            get
            {
                // Built once on first access and cached; DateCreated records that first access,
                // not the file write.
                if (s_defaultFeeds == null)
                {
                   
                    s_defaultFeeds = new List<Outline>();
                    Outline defaultFeed = new Outline();

                    defaultFeed.DateCreated = System.DateTime.Now;
                    defaultFeed.Text = "Corporate News and Announcements";
                    defaultFeed.IsAnnouncement = "Y";
                    defaultFeed.XmlUrl = "http://www.news.example/website/rss/rssnewsfeed.aspx";

                    s_defaultFeeds.Add(defaultFeed);
                }

                return s_defaultFeeds;
            }
            set
            {
                s_defaultFeeds = value;
            }
        }
        
        public static DefaultSubscribedFeedsDelegate DefaultSubscribedFeeds;

        /// <summary>
        /// Gets or Sets the implementation of IBentleyRSSSettingsProvider. If not set RSS feeds will not work!
        /// </summary>
        public static IBentleyRSSSettingsProvider SettingsProvider
        {
            get
            {
                return s_BentleyRSSSettingsProvider;
            }
            set
            {
                s_BentleyRSSSettingsProvider = value;
            }
        }
               
        /// <summary>
        /// Gets URL from BUDDI
        /// </summary>
        /// <param name="urlName">Url name doesn't include the domain</param>
        /// <returns></returns>
        public static string GetUrlFromBUDDI(string urlName, int regionCode)
        {
            // Each call first makes a live HTTP request through CheckForInternetConnection, so a
            // lookup costs an extra round trip and returns empty when offline.
            if (!IsNetworkAvailable())
            {
                return string.Empty;
            }

            // The discovery client is created lazily and reused for every later lookup.
            if (s_buddiClent == null)
            {
                s_buddiClent = new Bentley.Discovery.BUDDIClient();
            }

            return s_buddiClent.GetUrl(urlName, regionCode);
        }


        /// <summary>
        /// If a feed have a BUDDI name, find URL from BUDDI. If BUDDI doesn't work, find URL from XMLUrl.
        /// </summary>
        /// <param name="outline"></param>
        /// <returns></returns>
        public static string GetOutlineUrl(Outline outline)
        {
            // Returns XmlUrl if BUDDI query fails
            string url = string.Empty;
            if (!string.IsNullOrEmpty(outline.BuddiName))
            {
                // Region code 1 is always used here; an empty result from discovery falls back to
                // XmlUrl.
                url = Utilities.GetUrlFromBUDDI(outline.BuddiName, 1);
            }
            if (string.IsNullOrEmpty(url))
            {
                url = outline.XmlUrl;
            }
            return url;
        }
        

        /// <summary>
        /// Serializes the subscribed feeds to local XML.
        /// </summary>
        /// <param name="feeds">The feeds.</param>
        public static void SerializeToXML(SubscribedRSSFeeds feeds)
        {
            SerializeToLocalXml(feeds, RSS_FEED_FILE);
        }

        public static void SerializeToOPML(RSSManifestSeed seed)
        {
            SerializeToLocalXml(seed, RSS_MANIFEST_SEED_FILE);
        }

        /// <summary>
        /// Serialize from custom RSS 2.0 base schema to local XML
        /// This method creates a file based on the supplied class contained in the Types namespace and a specified file path
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="t">An object of the type being serialized</param>
        /// <param name="path">The file path where the file will be saved to</param>
        public static void SerializeToLocalXml<T>(T t, string path)
        {
            XmlSerializerNamespaces ns = new XmlSerializerNamespaces();
            // The empty prefix mapping keeps the serializer from writing the xsi and xsd namespace
            // declarations on the root element.
            ns.Add("", "");

            XmlSerializer Xs = (XmlSerializer)SerializerHelper.GetSerializerByType(typeof(T));
            // StreamWriter overwrites the whole file; if Serialize throws, the writer is not
            // closed and the file may be left partial.
            TextWriter Tw = new StreamWriter(path);
            Xs.Serialize(Tw, t, ns);
            Tw.Close();
        }


        /// <summary>
        /// Deserialize from custom RSS 2.0 base schema from local XML
        /// This method creates an instance of the Type class by reading the XML from file
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="path">The file path to read XML from</param>
        /// <returns>The deserialized Object of the Type class</returns>
        public static T DeserializeFromLocalXml<T>(string path)
        {
            T t = default(T);
            try
            {
                // A missing file is created empty and the call returns default(T) after a one
                // second pause; the next call then takes the empty-file branch.
                if (!File.Exists(path))
                {
                    //The xml file is not yet ready, so let's wait for 1 secs
                    File.Create(path).Close();
                    Thread.Sleep(1000);
                    return t;
                }
                XmlSerializer Xs = (XmlSerializer)SerializerHelper.GetSerializerByType(typeof(T)); 
                using (TextReader Tr = new StreamReader(path))
                {
                    if (Tr == null)
                        return t;
                    else
                    {
                        // Peek returns -1 for an empty file, so a zero-length file yields default(T)
                        // instead of a serializer exception.
                        if (Tr.Peek() > 0)
                        {
                            t = (T)Xs.Deserialize(Tr);
                        }
                    }
               
                    // close the reader.
                    Tr.Close();
                }
            }
            catch (Exception)
            {
               
            }

            return t;
        }

        public static SubscribedRSSFeeds DeserializeSubscribedFeeds()
        {
            try
            {
                if (!File.Exists(RSS_FEED_FILE))
                {
                    // The seed folder can hold a starter RSSFeeds.xml, copied into the data folder
                    // only on first run when no subscribed file exists yet.
                    string seedFile = Path.Combine(MS_SEED_PATH, RSS_FEEDS_FILENAME);
                    if (File.Exists(seedFile) && !File.Exists(RSS_FEED_FILE))
                    {
                        File.Copy(seedFile, RSS_FEED_FILE , true);
                        Thread.Sleep(1000);
                    }
                }
            }
            catch
            {}

            // Returns null when the file is missing, empty or unreadable, and in the missing case
            // also leaves an empty file behind.
            SubscribedRSSFeeds subscribedFeeds = DeserializeFromLocalXml<SubscribedRSSFeeds>(RSS_FEED_FILE);
               
            if (subscribedFeeds == null)
                subscribedFeeds = new SubscribedRSSFeeds();

            // Outlines is replaced only when it is null. A delegate result replaces the fresh
            // empty list, so it must not return null or the Count check below throws.
            if (subscribedFeeds.Outlines == null)
            {
                subscribedFeeds.Outlines = new List<Outline>();

                if (DefaultSubscribedFeeds != null)
                {
                    subscribedFeeds.Outlines = DefaultSubscribedFeeds();
                }

            }

            // Whether the list is empty from the file or from the delegate, the built-in default
            // is added and written back, so a later load reads it from disk.
            if (subscribedFeeds.Outlines.Count == 0)
            {
                subscribedFeeds.Outlines.AddRange(DefaultFeeds);
                SerializeToXML(subscribedFeeds);
            }

            return subscribedFeeds;
        }

        public static RSSManifestSeed DeserializeRssManifestSeed()
        {
            return DeserializeFromLocalXml<RSSManifestSeed>(RSS_MANIFEST_SEED_FILE);	    
        }

        public static RSSXML DeserializeFromUrl(string url)
        {
            if (!IsNetworkAvailable())
            {
                return null;
            }

            RSSXML t = null;
            try
            {
                HttpWebRequest webReq = (HttpWebRequest)WebRequest.Create(url);
                using (HttpWebResponse webResp = (HttpWebResponse)webReq.GetResponse())
                {
                    // These settings are applied after GetResponse has already sent the request,
                    // so they have no effect on it.
                    webReq.Method = "Get";
                    webReq.KeepAlive = false;

                    // When the response names no character set, ISO-8859-1 is assumed, matching
                    // the HTTP/1.1 default for text content.
                    using (StreamReader Tr = new StreamReader(webResp.GetResponseStream(), Encoding.GetEncoding(string.IsNullOrEmpty(webResp.CharacterSet) ? "ISO-8859-1" :webResp.CharacterSet)))
                    {
                        XmlSerializer Xs = (XmlSerializer)SerializerHelper.GetSerializerByType(typeof(RSSXML));

                        t = (RSSXML)Xs.Deserialize(Tr);
                    }
                }
                    
            }
            catch (System.Net.Sockets.SocketException se)
            {
                // absorb exceptions of type SocketException. This is probably due to lost connection within the thread.
                Debug.WriteLine(se.Message);
            }
            catch (WebException we)
            {
                // absorb WebExceptions. This is probably due to lost connection, or web site not responding (esp. the BUDDI URLS)						
                Debug.WriteLine(we.Message, "RSS - new_resource");
            }
            catch (IOException ioe)
            {
                // absorb IOExceptions. This is probably due to web connection lost.		
                Debug.WriteLine(ioe.Message);
            }
            catch (Exception)
            {
            }
            return t;
        }

        /// <summary>
        /// Checks if a network connection is available.
        /// </summary>
        /// <returns></returns>
        public static bool IsNetworkAvailable()
        {
            // Reachability means one specific host answered; a working network that cannot reach
            // that host counts as unavailable.
            return CheckForInternetConnection();
            
        }
        public static bool CheckForInternetConnection()
        {
            try
            {
                // OpenRead succeeding is enough; the stream is disposed without reading any
                // content.
                using (var client = new WebClient())
                {
                    using (var stream = client.OpenRead("http://community.example"))
                    {
                        return true;
                    }
                }
            }
            catch
            {
                return false;
            }
        }
        private static bool IsNetworkAvailable(long minimumSpeed)
        {
            if (!System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable())
                return false;

            foreach (System.Net.NetworkInformation.NetworkInterface ni in System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces())
            {
                // discard because of standard reasons
                if ((ni.OperationalStatus != System.Net.NetworkInformation.OperationalStatus.Up) ||
                    (ni.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Tunnel) ||
                (ni.NetworkInterfaceType == System.Net.NetworkInformation.NetworkInterfaceType.Loopback))
                    continue;

                System.Net.NetworkInformation.IPInterfaceProperties properties = ni.GetIPProperties();
                System.Net.NetworkInformation.IPv4InterfaceStatistics stats = ni.GetIPv4Statistics();

                // An interface counts only if it got its address by DHCP, has traffic both ways,
                // and is faster than minimumSpeed bits per second.
                if ((properties.DhcpServerAddresses.Count > 0) && (stats.BytesReceived > 0) && (stats.BytesSent > 0) && (ni.Speed > minimumSpeed))
                    return true;
            }

            return false;
        }
    }

}
