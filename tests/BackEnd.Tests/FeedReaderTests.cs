using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Windows.Forms;
using Bentley.Discovery;
using Bentley.RSS;
using FeedServer;
using Xunit;

namespace BackEnd.Tests
{
    /// <summary>025: the feeds and discovery are served by the stand-in on 127.0.0.1, reached as the proxy.</summary>
    [Collection("Environment")]
    public class FeedReaderTests : IDisposable
    {
        const string NewsUrl = "http://www.news.example/website/rss/rssnewsfeed.aspx";
        const string EmptyUrl = "http://www.news.example/website/rss/empty.aspx";
        const string VersionsUrl = "http://www.news.example/website/rss/versions.aspx";

        static readonly string NewsFeed =
            "<rss version=\"2.0\"><channel><title>News</title>" +
            "<item><title>Bridge survey</title><link>http://www.news.example/a</link><pubDate>Tue, 15 Dec 2026 10:00:00 GMT</pubDate><category>NE</category>" +
            "<description>&lt;p&gt;The north   bridge&lt;/p&gt;</description></item>" +
            "<item><title>Logging course</title><link>http://www.news.example/b</link><pubDate>Mon, 07 Dec 2026 10:00:00 GMT</pubDate><category>ED</category><description>Two days</description></item>" +
            "<item><title>Holidays</title><link>http://www.news.example/c</link><pubDate>Sun, 06 Dec 2026 10:00:00 GMT</pubDate><description>Closed</description></item>" +
            "<item><title>For version 9</title><link>http://www.news.example/d</link><pubDate>Sat, 05 Dec 2026 10:00:00 GMT</pubDate><category>09.01</category><description>Old</description></item>" +
            "</channel></rss>";

        readonly StandInServer m_server = new StandInServer(
            new Dictionary<string, string> { { NewsUrl, NewsFeed }, { EmptyUrl, "<rss version=\"2.0\"><channel><title>Empty</title></channel></rss>" },
                { VersionsUrl, "<rss version=\"2.0\"><channel><title>Versions</title>" +
                    "<item><title>From 10.1</title><link>http://www.news.example/e</link><category>VGE10.1</category><description>Shown</description></item>" +
                    "<item><title>From 10.3</title><link>http://www.news.example/f</link><category>VGE10.3</category><description>Hidden</description></item>" +
                    "</channel></rss>" } },
            new Dictionary<string, string> { { "RSS.News", NewsUrl } });
        readonly IWebProxy m_proxy = WebRequest.DefaultWebProxy;
        readonly string m_folder = Path.Combine(Path.GetTempPath(), "FeedReaderTests-" + Guid.NewGuid().ToString("N"));

        public FeedReaderTests()
        {
            WebRequest.DefaultWebProxy = new WebProxy(m_server.Address);
            Directory.CreateDirectory(m_folder);
            Utilities.SetPaths(m_folder, m_folder);
            RssFeedTool.SystemVersion = new RssFeedTool.VersionNumber { release = 10, major = 2 };
        }

        public void Dispose()
        {
            Utilities.DefaultSubscribedFeeds = null;
            WebRequest.DefaultWebProxy = m_proxy;
            m_server.Dispose();
            Directory.Delete(m_folder, true);
        }

        static List<List<RSSItem>> Process(params Outline[] subscribed)
        {
            Utilities.SerializeToXML(new SubscribedRSSFeeds { Outlines = subscribed.ToList() });
            List<List<RSSItem>> raised = new List<List<RSSItem>>();
            EventHandler<RSSEventArgs> handler = (sender, e) => raised.Add(e.ItemList.ToList());
            RssFeedReader.Instance.OnRSSFeedProcessEventHandler += handler;
            try
            {
                RssFeedReader.Instance.ProcessRSSFeeds();
            }
            finally
            {
                RssFeedReader.Instance.OnRSSFeedProcessEventHandler -= handler;
            }
            return raised;
        }

        static string[] Titles(IEnumerable<RSSItem> items)
        {
            return items.Select(item => item.title).ToArray();
        }

        [Fact]
        public void ProcessingFetchesEachSubscribedFeedThroughDiscovery()
        {
            List<List<RSSItem>> raised = Process(new Outline { Text = "News", BuddiName = "RSS.News" });

            // The item for an older version than the host's is left out; markup leaves the description.
            Assert.Single(raised);
            Assert.Equal(new[] { "Bridge survey", "Logging course", "Holidays" }, Titles(raised[0]));
            Assert.Equal("The north bridge", raised[0][0].description);
            Assert.Equal(new DateTime(2026, 12, 15, 10, 0, 0), raised[0][0].pubDate);
        }

        [Fact]
        public void ACategoryChoiceKeepsItsItemsAndThoseWithoutCategory()
        {
            List<List<RSSItem>> raised = Process(new Outline { Text = "News", XmlUrl = NewsUrl, Category = "ED" });

            Assert.Equal(new[] { "Logging course", "Holidays" }, Titles(raised.Last()));
        }

        [Fact]
        public void AnItemForThisVersionAndLaterIsShown()
        {
            List<List<RSSItem>> raised = Process(new Outline { Text = "Versions", XmlUrl = VersionsUrl });

            Assert.Equal(new[] { "From 10.1" }, Titles(raised.Last()));
        }

        [Fact]
        public void AFeedWithoutItemsOrWithoutConnectionAddsNothing()
        {
            // One event per subscribed feed, each with all items so far.
            List<List<RSSItem>> raised = Process(new Outline { Text = "Empty", XmlUrl = EmptyUrl }, new Outline { Text = "News", XmlUrl = NewsUrl });
            Assert.Equal(2, raised.Count);
            Assert.Empty(raised[0]);
            Assert.Equal(3, raised[1].Count);

            // The probe finds no site: offline, nothing is fetched.
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:1/");
            raised = Process(new Outline { Text = "News", XmlUrl = NewsUrl });
            Assert.Empty(raised.Single());
        }

        [Fact]
        public void DiscoveryGivesTheServedUrl()
        {
            using (BUDDIClient client = new BUDDIClient())
            {
                Assert.Equal(NewsUrl, client.GetUrl("RSS.News"));
                Assert.Equal("", client.GetUrl("RSS.Unknown"));
            }
            // A proxy of its own with no stored credentials leaves the client unbuilt: null.
            using (BUDDIClient client = new BUDDIClient { Proxy = new WebProxy(m_server.Address) })
            {
                Assert.Null(client.GetUrl("RSS.News"));
            }
            // An unreachable service gives an empty URL.
            WebRequest.DefaultWebProxy = new WebProxy("http://127.0.0.1:1/");
            using (BUDDIClient client = new BUDDIClient())
            {
                Assert.Equal("", client.GetUrl("RSS.News"));
            }
            WebRequest.DefaultWebProxy = new WebProxy(m_server.Address);
            // A feed named for discovery falls back to its own URL when discovery has no answer.
            Assert.Equal(NewsUrl, Utilities.GetOutlineUrl(new Outline { BuddiName = "RSS.Unknown", XmlUrl = NewsUrl }));
        }

        static void WaitFor(Func<bool> done)
        {
            DateTime end = DateTime.Now.AddSeconds(30);
            while (!done() && DateTime.Now < end)
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(20);
            }
        }

        [Fact]
        public void TheReaderShowsTheItemsOfTheSubscribedFeeds()
        {
            // The reader reads its own settings folder; there the host's default subscriptions apply.
            Utilities.DefaultSubscribedFeeds = () => new List<Outline> { new Outline { Text = "News", BuddiName = "RSS.News" } };
            // As the host does: errors inside window messages (Mono has no user32 for the search box's border) are reported, not fatal.
            System.Threading.ThreadExceptionEventHandler report = (sender, e) => { };
            Application.ThreadException += report;
            using (Form form = new Form())
            {
                RssReaderUserControl reader = new RssReaderUserControl { Dock = DockStyle.Fill };
                form.Controls.Add(reader);
                form.Show();
                reader.Initialize();

                ToolStripSplitButton menu = GeoCoordinatesTests.Find<ToolStrip>(reader).SelectMany(strip => strip.Items.OfType<ToolStripSplitButton>()).Single();
                WaitFor(() => menu.DropDownItems["displaying"].Text.EndsWith("(3/3)"));
                Assert.Equal("Displaying  (3/3)", menu.DropDownItems["displaying"].Text);
                Assert.Equal(new object[] { "ED  (1)", "NE  (1)" }, ((ToolStripComboBox)menu.DropDownItems["categoryFilterCombo"]).Items.Cast<object>());
            }
            Application.ThreadException -= report;
        }

        [Fact]
        public void TheSettingsListTheOfferedFeedsAndSaveTheChoices()
        {
            Outline offered = new Outline { Text = "News", XmlUrl = NewsUrl, Category = "GE,NE,ED", Region = "R1,R2" };
            Utilities.SerializeToOPML(new RSSManifestSeed { Outlines = new List<Outline> { offered, new Outline { Text = "Tips", XmlUrl = EmptyUrl } } });
            Utilities.SerializeToXML(new SubscribedRSSFeeds { Outlines = new List<Outline> { new Outline { Text = "News", XmlUrl = NewsUrl } } });
            using (Form form = new Form())
            {
                RssSettingsControls settings = new RssSettingsControls { Dock = DockStyle.Fill };
                form.Controls.Add(settings);
                form.Show();
                settings.Initialize();

                TreeView tree = GeoCoordinatesTests.Find<TreeView>(settings).Single();
                Assert.Equal(new[] { "News", "Tips" }, tree.Nodes.Cast<TreeNode>().Select(node => node.Text));
                Assert.Equal(new[] { true, false }, tree.Nodes.Cast<TreeNode>().Select(node => node.Checked));
                CheckedListBox categories = (CheckedListBox)settings.Controls.Find("categoryCheckedListBox", true).Single();
                CheckedListBox regions = (CheckedListBox)settings.Controls.Find("regionCheckedListBox", true).Single();
                Assert.Equal(new[] { "Education", "General", "News" }, categories.Items.Cast<string>());
                Assert.Equal(3, categories.CheckedItems.Count);
                Assert.Equal(new[] { "Region 1", "Region 2" }, regions.Items.Cast<string>());

                // Leaving out one category and one region narrows the saved subscription.
                categories.SetItemChecked(categories.Items.IndexOf("General"), false);
                regions.SetItemChecked(regions.Items.IndexOf("Region 1"), false);
                bool saved = false;
                settings.UpateButtonClicked += delegate { saved = true; };
                ((Button)settings.Controls.Find("applyButton", true).Single()).PerformClick();

                Assert.True(saved);
                Outline subscribed = Utilities.DeserializeSubscribedFeeds().Outlines.Single();
                Assert.Equal("News", subscribed.Text);
                Assert.Equal("NE,ED", subscribed.Category);
                Assert.Equal("R2", subscribed.Region);
            }
        }
    }
}
