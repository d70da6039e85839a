using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Windows.Forms;
using Bentley.Discovery;
using Bentley.RSS;
using FeedServer;

namespace Examples
{
    /// <summary>
    /// 025: the host's part for the feed reader. Serves a feed (the file given, or a sample) and a
    /// discovery answer from the stand-in server on 127.0.0.1, which the HTTP clients reach as
    /// their proxy; subscribes to the feed by its discovery name; processes the subscribed feeds and
    /// prints the items; looks the URL up through the discovery client; then shows the reader control
    /// and the settings control on a form for the given seconds (default 10).
    /// Usage: Examples.exe 025 [feed.xml] [seconds]
    /// </summary>
    public static class Part025
    {
        // The folder the reader control reads its settings from (RssReader.Initialize).
        const string SettingsFolder = "C:\\Users\\Public\\Documents\\Bentley\\belleLia\\Settings";
        const string FeedUrl = "http://www.news.example/website/rss/rssnewsfeed.aspx";
        const string DiscoveryName = "RSS.CorporateNews";

        const string SampleFeed =
            "<?xml version=\"1.0\" encoding=\"utf-8\"?><rss version=\"2.0\"><channel><title>Corporate news</title>" +
            "<item><title>Release 10.2 is out</title><link>http://www.news.example/news/102</link><author>Product team</author>" +
            "<pubDate>Mon, 14 Dec 2026 09:00:00 GMT</pubDate><category>RP</category><description>&lt;p&gt;The new release brings faster terrain models.&lt;/p&gt;</description></item>" +
            "<item><title>Training week</title><link>http://www.news.example/news/training</link><author>Education</author>" +
            "<pubDate>Fri, 11 Dec 2026 12:00:00 GMT</pubDate><category>ED</category><description>Courses on reports and exchanges.</description></item>" +
            "<item><title>Office closed on holidays</title><link>http://www.news.example/news/holidays</link>" +
            "<pubDate>Thu, 10 Dec 2026 08:00:00 GMT</pubDate><description>Support answers again on 4 January.</description></item>" +
            "</channel></rss>";

        public static int Run(string[] args)
        {
            string feed = args.Length > 0 ? File.ReadAllText(args[0]) : SampleFeed;
            int seconds = args.Length > 1 ? int.Parse(args[1]) : 10;

            // The settings folder is a Windows path: under Mono it is one folder name, made in a scratch folder.
            Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Part025")).FullName);
            Directory.CreateDirectory(SettingsFolder);

            using (StandInServer server = new StandInServer(
                new Dictionary<string, string> { { FeedUrl, feed } },
                new Dictionary<string, string> { { DiscoveryName, FeedUrl } }))
            {
                // The proxy setting that the HTTP clients honour points them at the stand-in.
                WebRequest.DefaultWebProxy = new WebProxy(server.Address);

                // What the host sets before processing: its version and the settings folders.
                RssFeedTool.SystemVersion = new RssFeedTool.VersionNumber { release = 10, major = 2 };
                Utilities.SetPaths(SettingsFolder, SettingsFolder);
                WriteSettings();

                // Process the subscribed feeds.
                List<RSSItem> items = new List<RSSItem>();
                RssFeedReader.Instance.OnRSSFeedProcessEventHandler += (sender, e) => items = e.ItemList;
                RssFeedReader.Instance.ProcessRSSFeeds();
                Console.WriteLine("{0} items:", items.Count);
                foreach (RSSItem item in items)
                {
                    Console.WriteLine("  {0} | {1} | {2} | {3}", item.pubDateString, item.title, string.Join(",", item.Categories), item.description);
                }

                // Discovery.
                using (BUDDIClient client = new BUDDIClient())
                {
                    Console.WriteLine("discovery {0}: {1}", DiscoveryName, client.GetUrl(DiscoveryName));
                }

                // The reader and the settings control.
                ShowControls(seconds);
            }
            return 0;
        }

        static void WriteSettings()
        {
            Outline offered = new Outline { Text = "Corporate News and Announcements", BuddiName = DiscoveryName, Category = "GE,NE,ED,RP,CR", Region = "R1,R2,R3" };
            offered.Outlines.Add(new Outline { Text = "Training", XmlUrl = FeedUrl, Category = "ED" });
            Utilities.SerializeToOPML(new RSSManifestSeed { Outlines = new List<Outline> { offered, new Outline { Text = "Product tips", XmlUrl = FeedUrl } } });

            Outline subscribed = offered.Copy(false);
            subscribed.Category = "";
            subscribed.Region = "";
            Utilities.SerializeToXML(new SubscribedRSSFeeds { Outlines = new List<Outline> { subscribed } });
        }


        static void ShowControls(int seconds)
        {
            Form form = new Form { Text = "025 feed reader and subscriptions", Width = 1000, Height = 560 };
            RssReaderUserControl reader = new RssReaderUserControl { Dock = DockStyle.Left, Width = 440 };
            RssSettingsControls settings = new RssSettingsControls { Dock = DockStyle.Fill };
            form.Controls.Add(settings);
            form.Controls.Add(reader);
            // The host reports what fails inside a window's messages (Mono has no user32 for TextBoxEx's border).
            Application.ThreadException += (sender, e) => Console.Error.WriteLine("window error: " + e.Exception.Message);
            form.Load += delegate
            {
                reader.Initialize();
                settings.Initialize();
            };
            System.Windows.Forms.Timer close = new System.Windows.Forms.Timer { Interval = seconds * 1000 };
            ToolStripSplitButton opened = null;
            close.Tick += delegate { form.Close(); };
            close.Start();

            // Mono's WebBrowser draws no page, so once the feeds are in, the reader's sort and
            // filter menu is opened: it shows how many items are displayed and their categories.
            System.Windows.Forms.Timer open = new System.Windows.Forms.Timer { Interval = Math.Min(3000, seconds * 500) };
            open.Tick += delegate
            {
                open.Stop();
                foreach (ToolStripSplitButton menu in Part010.Find<ToolStrip>(reader).SelectMany(strip => strip.Items.OfType<ToolStripSplitButton>()))
                {
                    foreach (ToolStripItem item in menu.DropDownItems)
                    {
                        string text = item is ToolStripComboBox ? string.Join("; ", ((ToolStripComboBox)item).Items.Cast<object>()) : item.Text;
                        if (text.Length > 0)
                        {
                            Console.WriteLine("reader menu: " + text);
                        }
                    }
                    menu.ShowDropDown();
                    opened = menu;
                }
            };
            open.Start();
            Application.Run(form);
            if (opened != null)
            {
                // Disposed while the display is there: Mono's finalizers would lay the menu out after it is gone.
                opened.DropDown.Dispose();
            }
        }
    }
}
