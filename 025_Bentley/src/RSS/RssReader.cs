/*
 * A WinForms control that downloads the subscribed RSS feeds on a BackgroundWorker, keeps the
 * items in lists grouped by region and by category, and shows them as HTML in an embedded
 * WebBrowser, where the user can sort, filter and search them by keyword. Initialize must be
 * called once after construction. It creates the collections, starts the first worker run, and
 * starts a background thread that wakes every ten minutes, or when the network comes back, and
 * queues another run on the UI thread through BeginInvoke. DoWork clears and refills the shared
 * collections under m_itemsLock, one feed at a time. Each progress report drops the cached sorted
 * HTML and redraws the newest-first view on the UI thread. Dispose cancels the worker, signals the
 * periodic thread to stop and waits for it to exit.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Net.NetworkInformation;
using System.Runtime.CompilerServices;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Windows.Forms;

using Bentley.RSS.Controls;
using Bentley.RSS.Support;
using Microsoft.Win32;

namespace Bentley.RSS
{
    /// <summary>
    /// Subclasses must override SettingsButton_Click, because the base version throws. Initialize
    /// must run before the control is shown, because every collection stays null until then.
    /// </summary>
    public class RssReader : UserControl
    {
        #region Private Fields
        // Holds all the retrieved RSS items.
        private System.Collections.Generic.List<RSSItem> m_rssItems;
        // Hold RSS items by category
        private System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<RSSItem>> m_categoryRssItems;
        // Hold RSS items by category
        private System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<RSSItem>>  m_regionRssItems;
        // Key: RSSItem title; Value: corresponding Category code
        private System.Collections.Generic.Dictionary<string, string>  m_itemsCategory;

        /// <summary>
        /// Direction that the next title-sort click will use. It is flipped after each title click
        /// and set back to true when a date or author sort is clicked.
        /// </summary>
        private bool m_sortByTitleAscending = true;
        /// <summary>
        /// Maps each title to its item. Repeated titles are stored under suffixed keys so that no
        /// item is dropped. SortByTitle fills it lazily and ResetSortItems empties it.
        /// </summary>
        private System.Collections.Generic.SortedDictionary<string, RSSItem> m_titleSortedItems;
        private bool m_sortByAuthorAscending = true;
        /// <summary>
        /// Maps each author, or the creator when there is no author, to its item. Repeats get
        /// suffixed keys in the same way as in the title map.
        /// </summary>
        private System.Collections.Generic.SortedDictionary<string, RSSItem> m_authorSortedItems;
        /// <summary>
        /// Maps each publication date to every item with that timestamp, so items that share a date
        /// are all kept.
        /// </summary>
        private System.Collections.Generic.SortedDictionary<System.DateTime, System.Collections.Generic.List<RSSItem>> m_dateSortedItems;

        /// <summary>
        /// Cached HTML for each of the six sort orders. A builder shorter than two characters
        /// counts as not yet built. ResetSortItems replaces all six with empty builders whenever
        /// the items change.
        /// </summary>
        private System.Text.StringBuilder m_sortedByTitleAsc;
        private System.Text.StringBuilder m_sortedByTitleDes;
        private System.Text.StringBuilder m_sortedByAuthorAsc;
        private System.Text.StringBuilder m_sortedByAuthorDes;
        private System.Text.StringBuilder m_sortedByDateAsc;
        private System.Text.StringBuilder m_sortedByDateDes;

        /// <summary>
        /// Only chooses which icon the filter split button shows; it does not change which items
        /// are displayed.
        /// </summary>
        private bool m_isFilterActive = false;
        /// <summary>
        /// Starts false. ShowRssFeeds also sets it to false before each redraw, so every redraw
        /// opens on the newest-first order.
        /// </summary>
        private bool m_sortByDateAscending;
        /// <summary>
        /// Maps each category code to the temp-file path of its 32x32 bitmap. The path is written
        /// as the img src of each rendered item.
        /// </summary>
        private System.Collections.Generic.Dictionary<CategoryCode, string> m_categoryImages;
        /// <summary>
        /// Built lazily by the CssStyle and Footer properties, then reused.
        /// </summary>
        private string m_cssStyle;
        private string m_footer;
        private Image m_upImage;
        private Image m_downImage;
        private Image m_activeFilterImg = null;
        private Image m_inactiveFilterImg = null;

        /// <summary>
        /// Id shared by the footer button markup in GetFooter and the lookup in
        /// WebBrowser_DocumentCompleted, so both must use the same value.
        /// </summary>
        private readonly string m_showAllBtnID = "btnShowAll";

        // A thread to read RSS feeds parodically.
        private Thread m_threadPersistent = null;
        // A thread to read RSS feeds for once.
        private Thread m_threadOnce = null;
        // A flag indicates no need to do anything.
        private volatile bool m_endAllThreads = false;
        // A flag indicates no need to update threads.
        private volatile bool m_endUpdateThread = false;

        /// <summary>
        /// Milliseconds the periodic thread waits between refreshes: 600000 ms is 10 minutes.
        /// </summary>
        private readonly int INTERVAL_TIME = 600000;
        /// <summary>
        /// Used by the network handlers, by the offline path of DoWork and by the polling loop of
        /// UpdateFeedsOnce.
        /// </summary>
        private readonly int DELAY_TIME = 3000; // 3 seconds
        // Use to notify specific thread
        private AutoResetEvent m_autoResetEvent = new AutoResetEvent(false);
        /// <summary>
        /// Wraps m_backgroundWorker.RunWorkerAsync so the periodic and one-shot threads can marshal
        /// it to the UI thread with BeginInvoke. m_asyncResult holds the last such call, so a
        /// second call is not queued while the first is still pending.
        /// </summary>
        private delegate void UpdateDelegate();
        private UpdateDelegate m_updator = null;
        private IAsyncResult m_asyncResult = null;

        private BackgroundWorker m_backgroundWorker = null;
        /// <summary>
        /// Written by the network handlers and read by DoWork and ProgressChanged. When it is
        /// false, DoWork shows the offline message instead of loading feeds.
        /// </summary>
        private bool m_isOnline = true;
        // Guards the RSS item collections shared between the worker and the UI thread.
        private readonly object m_itemsLock = new object();

        private System.ComponentModel.IContainer components;
        #endregion

        /// <summary>
        /// Builds only the designer controls. Every collection and thread is created later, in
        /// Initialize.
        /// </summary>
        public RssReader()
        {
            this.InitializeComponent();
        }

        /// <summary>
        /// The order of steps matters here. The collections and category images must exist before
        /// the first worker run and before any HTML is rendered. The worker must be created before
        /// m_updator wraps its RunWorkerAsync.
        /// </summary>
        public void Initialize()
        {
            // Initialize RSS Feed Reader tool
            RssFeedTool.Initialize();

            // set configuration save path so that Bentley.RSS.Properties.Settings (SubscribedFeeds) can be retrieved
            Utilities.SetPaths
                ("C:\\Users\\Public\\Documents\\Bentley\\belleLia\\Settings",
                "C:\\Users\\Public\\Documents\\Bentley\\belleLia\\Settings");

            // Gives the browser an empty document until the first feeds are rendered.
            this.webBrowser1.DocumentText = "";
            // hide filters at first, will load them in ShowRssFeeds()
            this.filterByRegion.Visible = false;
            this.regionFilterCombo.Visible = false;
            this.filterByCategory.Visible = false;
            this.categoryFilterCombo.Visible = false;
            // Set the default item of FilterSplitButton to sortByDate
            this.filterSplitBtn.DefaultItem = this.sortByDate;
            // The clipping Paint handler and the search click are wired here in code, not in
            // InitializeComponent.
            toolStrip1.Paint += new PaintEventHandler(this.ToolStrip_Paint);
            searchBtn.Click += new EventHandler(this.SearchButton_Click);

            // All collections are created before RunWorkerAsync, because DoWork clears and fills
            // them right away.
            m_itemsCategory = new System.Collections.Generic.Dictionary<string, string>();
            m_titleSortedItems = new System.Collections.Generic.SortedDictionary<string, RSSItem>();
            m_authorSortedItems = new System.Collections.Generic.SortedDictionary<string, RSSItem>();
            m_dateSortedItems = new System.Collections.Generic.SortedDictionary<System.DateTime, System.Collections.Generic.List<RSSItem>>();
            m_rssItems = new System.Collections.Generic.List<RSSItem>();
            m_categoryRssItems = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<RSSItem>>();
            m_regionRssItems = new System.Collections.Generic.Dictionary<string, System.Collections.Generic.List<RSSItem>>();
            m_sortedByDateAsc = new System.Text.StringBuilder();
            m_sortedByDateDes = new System.Text.StringBuilder();
            m_sortedByTitleAsc = new System.Text.StringBuilder();
            m_sortedByTitleDes = new System.Text.StringBuilder();
            m_sortedByAuthorAsc = new System.Text.StringBuilder();
            m_sortedByAuthorDes = new System.Text.StringBuilder();

            m_categoryImages = new System.Collections.Generic.Dictionary<CategoryCode, string>();
            // Must run before any item is rendered: WriteFeedAsHtmlWithTitleDescr reads
            // m_categoryImages through the indexer, which has no fallback for a missing key.
            this.GetCategoryImages();

            // Get embedded images
            Image filterOverlayImg = BentleyRSSResourceManager.GetIconBitmapByName("RssFilter", new Size(16, 16));
            Image activeOverlayImg = BentleyRSSResourceManager.GetIconBitmapByName("StatusGood_Subicon", new Size(16, 16));
            Image inactiveOverlayImg = BentleyRSSResourceManager.GetIconBitmapByName("StatusInactive_Subicon", new Size(16, 16));
            // Each icon is the filter image with a status badge drawn over it. If either source
            // bitmap is missing, DrawOverlayImage returns null and the button shows no image.
            m_activeFilterImg = this.DrawOverlayImage(activeOverlayImg, filterOverlayImg);
            m_inactiveFilterImg = this.DrawOverlayImage(inactiveOverlayImg,filterOverlayImg);
            m_downImage = BentleyRSSResourceManager.GetIconBitmapByName("DownItem", new Size(16, 16));
            m_upImage = BentleyRSSResourceManager.GetIconBitmapByName("UpItem", new Size(16, 16));

            settingsBtn.Image = BentleyRSSResourceManager.GetIconBitmapByName("RssSettings", new Size(16, 16)) as Bitmap;
            searchBtn.Image = BentleyRSSResourceManager.GetIconBitmapByName("RssSearch", new Size(16, 16)) as Bitmap;

            this.SetFilterButtonImage(m_isFilterActive);

            // if network is avaiable, show rss feeds
            m_isOnline = Utilities.IsNetworkAvailable();

            // These handlers sleep three seconds before checking the network again, and they wake
            // the periodic thread only when the network is available.
            NetworkChange.NetworkAddressChanged += this.NetworkChange_NetworkAddressChanged;
            NetworkChange.NetworkAvailabilityChanged += this.NetworkChange_NetworkAvailabilityChanged;
            this.InitializeWebBrowser();
            this.InitializeBackgroundWorker();
            // The first fetch starts at once, whether or not the control is visible yet.
            m_backgroundWorker.RunWorkerAsync();

            // Since it is different to use BeginInvoke under multi-threads environment, so make a delegate here.
            m_updator = new UpdateDelegate(m_backgroundWorker.RunWorkerAsync);
            // A background thread, so it does not keep the process alive. Dispose ends it through
            // m_endAllThreads and m_autoResetEvent.
            m_threadPersistent = new Thread(new ThreadStart(this.UpdateFeedsPeriodically));
            m_threadPersistent.IsBackground = true;
            m_threadPersistent.Start();

            // Validated re-applies the browser properties. VisibleChanged redraws the feeds
            // whenever the control becomes visible.
            this.Validated += new EventHandler(this.RssReader_Validated);
            this.VisibleChanged += new EventHandler(this.RssReader_VisibleChanged);
        }

        /// <summary>
        /// Re-applies the WebBrowser settings each time the control is validated.
        /// </summary>
        private void RssReader_Validated(object sender, EventArgs e)
        {
            // UI part will be reset when switch to belleLia then switch back to this tool
            // But the following webBrowser properties will not be kept, so we do it here.
            this.SetWebBrowserProperties();
        }

        /// <summary>
        /// Redraws through BeginInvoke, so the redraw runs after the current message and is skipped
        /// when no window handle exists yet.
        /// </summary>
        private void RssReader_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                this.ShowRssFeedsCrossThread();
            }
        }

        /// <summary>
        /// Progress reporting drives the redraws, once per loaded feed. Cancellation support is
        /// used by Dispose, which calls CancelAsync.
        /// </summary>
        private void InitializeBackgroundWorker()
        {
            m_backgroundWorker = new BackgroundWorker();
            m_backgroundWorker.WorkerReportsProgress = true;
            m_backgroundWorker.WorkerSupportsCancellation = true;

            m_backgroundWorker.DoWork += new DoWorkEventHandler(this.BackgroundWorker_DoWork);
            m_backgroundWorker.ProgressChanged += new ProgressChangedEventHandler(this.BackgroundWorker_ProgressChanged);
        }

        /// <summary>
        /// Replaces the browser's own context menu with Copy and Copy All items. DocumentCompleted
        /// hooks up the footer's show-all button, and NewWindow sends link clicks to an external
        /// program.
        /// </summary>
        private void InitializeWebBrowser()
        {
            // Override IsWebBrowserContextMenuEnabled to not show the default context menu
            this.webBrowser1.IsWebBrowserContextMenuEnabled = false;
            ToolStripMenuItem copyMenuItem = new ToolStripMenuItem(BentleyRSSResourceManager.GetLocalizedString("Copy"));
            ToolStripMenuItem copyAllMenuItem = new ToolStripMenuItem(BentleyRSSResourceManager.GetLocalizedString("CopyAll"));
            copyMenuItem.Click += new EventHandler(this.CopyItem_Click);
            copyAllMenuItem.Click += new EventHandler(this.CopyAllItem_Click);
            this.webBrowser1.ContextMenuStrip = new ContextMenuStrip();
            this.webBrowser1.ContextMenuStrip.Items.Add(copyMenuItem);
            this.webBrowser1.ContextMenuStrip.Items.Add(copyAllMenuItem);

            this.webBrowser1.DocumentCompleted += new WebBrowserDocumentCompletedEventHandler(this.WebBrowser_DocumentCompleted);
            this.webBrowser1.NewWindow += new CancelEventHandler(this.WebBrowser_NewWindow);
        }

        /// <summary>
        /// Sets the drop, shortcut and script-error options of the browser; called from the
        /// Validated handler.
        /// </summary>
        private void SetWebBrowserProperties()
        {
            this.webBrowser1.AllowWebBrowserDrop = false;
            this.webBrowser1.WebBrowserShortcutsEnabled = true;
            this.webBrowser1.ScriptErrorsSuppressed = true;
        }

        #region Handler of Network Status Changes
        /// <summary>
        /// Waits three seconds for the connection to settle, then checks again. Only a change to
        /// online wakes the periodic thread for an immediate refresh. Going offline just clears the
        /// flag, which the next DoWork turns into the offline message.
        /// </summary>
        private void NetworkChange_NetworkAvailabilityChanged(object sender, NetworkAvailabilityEventArgs e)
        {
            Thread.Sleep(this.DELAY_TIME);
            m_isOnline = Utilities.IsNetworkAvailable();
            if (m_isOnline)
            {
                m_autoResetEvent.Set();
            }
        }

        /// <summary>
        /// Same behaviour as the availability handler: after an address change, wait, check again,
        /// and wake the periodic thread only when online.
        /// </summary>
        private void NetworkChange_NetworkAddressChanged(object sender, EventArgs e)
        {
            Thread.Sleep(this.DELAY_TIME);
            m_isOnline = Utilities.IsNetworkAvailable();
            if (m_isOnline)
            {
                m_autoResetEvent.Set();
            }
        }

        /// <summary>
        /// WaitOne returns either after INTERVAL_TIME or as soon as a network handler or Dispose
        /// sets the event. Then, when the worker is idle, no earlier BeginInvoke is pending, and
        /// the control has a handle and is visible, it queues one RunWorkerAsync on the UI thread.
        /// If any of these checks fails, that pass does nothing and the thread waits again.
        /// </summary>
        private void UpdateFeedsPeriodically()
        {
            while (!this.Disposing)
            {
                // Default interval for updating is 10 minutes (600000). Note it should not happen frequently.
                m_autoResetEvent.WaitOne(this.INTERVAL_TIME);

                // Drops any signal that arrived while this pass was running, so the next wait
                // lasts a full interval.
                m_autoResetEvent.Reset();
                // m_endAllThreads is set by Dispose, which then waits in Join for this loop to
                // end.
                if (m_endAllThreads || this.Disposing)
                    break;
                if (this.IsDisposed)
                    return;

                // Invoke a background thread to read RSS feeds
                if (!m_backgroundWorker.IsBusy)
                {
                    // Don't give a chance to do Invoke if there has been a pending one
                    if (m_asyncResult == null || m_asyncResult.IsCompleted)
                    {
                        // BeginInvoke needs a window handle. A hidden control skips this refresh
                        // and tries again after the next wake-up.
                        if (this.IsHandleCreated && this.Visible)
                            m_asyncResult = this.BeginInvoke(m_updator);
                    }
                }
            }
        }

        /// By default, it will read RSS feeds every 10 minutes, instead of this method triggered by
        /// reloading web browser, in case user reads the web page a long time and cannot get the most
        /// recent RSS feeds.
        private void UpdateFeedsOnce()
        {
            while (!this.Disposing)
            {
                if (!m_backgroundWorker.IsBusy)
                {
                    // Don't give a chance to do Invoke if there has been a pending one
                    if (m_asyncResult == null || m_asyncResult.IsCompleted)
                    {
                        // This flag should only be used in UpdateFeedsOnce(), which is only trigger by
                        // clicking refresh button. Once it is set to true, no more background thread
                        // (scheduledthread will be running util click refresh button again.)
                        m_endUpdateThread = false;

                        if (this.IsHandleCreated && this.Visible)
                            m_asyncResult = this.BeginInvoke(m_updator);
                        break;
                    }
                }
                // Sleeps three seconds before checking the worker again.
                Thread.Sleep(this.DELAY_TIME);
            }
        }

        /// <summary>
        /// Public refresh entry point. Setting m_endUpdateThread makes a running DoWork stop at its
        /// next feed and makes ProgressChanged stop redrawing. A fresh UpdateFeedsOnce thread then
        /// waits for the worker to go idle and queues a new run. Any earlier one-shot thread that
        /// has not stopped is aborted first.
        /// </summary>
        public void ReadRssFeedsAsync()
        {
            // If a thread always updating is running, stop it.
            m_endUpdateThread = true;

            // Update RSS feeds
            if (m_threadOnce == null || m_threadOnce.ThreadState == System.Threading.ThreadState.Stopped)
            {
                m_threadOnce = new Thread(new ThreadStart(this.UpdateFeedsOnce));
                m_threadOnce.IsBackground = true;
                m_threadOnce.Start();
            }
            else
            {
                // Aborts the earlier polling thread before starting a new one.
                m_threadOnce.Abort();
                m_threadOnce = new Thread(new ThreadStart(this.UpdateFeedsOnce));
                m_threadOnce.IsBackground = true;
                m_threadOnce.Start();
            }
        }
        #endregion

        /// <summary>
        /// Swaps between the two precomposed icons; no drawing happens here.
        /// </summary>
        private void SetFilterButtonImage(bool isActive)
        {
            if (isActive)
                filterSplitBtn.Image = m_activeFilterImg;
            else
                filterSplitBtn.Image = m_inactiveFilterImg;
        }

        /// <summary>
        /// Draw overlay image on background image.
        /// </summary>
        /// <param name="overlayImg"></param>
        /// <param name="backgroundImg"></param>
        /// <returns></returns>
        private Image DrawOverlayImage(Image overlayImg, Image backgroundImg)
        {
            if (null == overlayImg || null == backgroundImg)
                return null;

            Image outputImg = new Bitmap(backgroundImg.Width, backgroundImg.Height);

            using (Graphics g = Graphics.FromImage(outputImg))
            {
                g.DrawImage(backgroundImg, new Point(0, 0));
                g.DrawImage(overlayImg, new Point(0, 0));
            }

            return outputImg;
        }

        /// <summary>
        /// Runs on the UI thread. It holds m_itemsLock so the worker cannot change the collections
        /// while the filter lists and sort HTML are built from them. Setting m_sortByDateAscending
        /// to false before calling SortByDate_Click renders newest first; the click handler then
        /// flips the flag to true, so the user's next date click sorts oldest first.
        /// </summary>
        private void ShowRssFeeds()
        {
            lock (m_itemsLock)
            {
                this.InitializeRegionFilter();
                this.InitializeCategoryFilter();
                this.SetDisplayingText(m_rssItems.Count);

                m_isFilterActive = false;
                this.SetFilterButtonImage(m_isFilterActive);
                m_sortByDateAscending = false;
                this.SortByDate_Click(null, null);
            }
        }

        /// <summary>
        /// Safe to call from the worker's threads, because it only queues ShowRssFeeds. Without a
        /// window handle, nothing is queued and the redraw is skipped.
        /// </summary>
        private void ShowRssFeedsCrossThread()
        {
            if (this.IsHandleCreated)
            {
                this.BeginInvoke((MethodInvoker)delegate() { this.ShowRssFeeds(); });
            }
        }

        /// <summary>
        /// Region combo box only includes the ones where RSS items are.
        /// </summary>
        private void InitializeRegionFilter()
        {
            // Clean the combo box before load items to aviod adding repeated items
            regionFilterCombo.Items.Clear();
            // Clearing the selection can raise SelectedIndexChanged. The handler returns early
            // when SelectedItem is null.
            regionFilterCombo.SelectedIndex = -1;
            regionFilterCombo.Text = "";
            if (0 < m_regionRssItems.Keys.Count)
            {
                foreach (string region in m_regionRssItems.Keys)
                {
                    regionFilterCombo.Items.Add(string.Format("{0}  ({1})", region, m_regionRssItems[region].Count));
                }
                this.filterByRegion.Visible = true;
                this.regionFilterCombo.Visible = true;
            }
            else
            {
                this.filterByRegion.Visible = false;
                this.regionFilterCombo.Visible = false;
            }
        }

        /// <summary>
        /// Category combo box only includes the ones where RSS items are.
        /// </summary>
        private void InitializeCategoryFilter()
        {
            // Clean the combo box before load items to aviod adding repeated items
            categoryFilterCombo.Items.Clear();
            categoryFilterCombo.SelectedIndex = -1;
            categoryFilterCombo.Text = "";
            if (0 < m_categoryRssItems.Keys.Count)
            {
                foreach (string cate in m_categoryRssItems.Keys)
                {
                    categoryFilterCombo.Items.Add(string.Format("{0}  ({1})", cate, m_categoryRssItems[cate].Count));
                }
                this.filterByCategory.Visible = true;
                this.categoryFilterCombo.Visible = true;
            }
            else
            {
                this.filterByCategory.Visible = false;
                this.categoryFilterCombo.Visible = false;
            }
        }

        /// <summary>
        /// Shows the number of displayed items over the total number of items; for example, 4
        /// matches out of 20 items reads "(4/20)" after the localized label.
        /// </summary>
        private void SetDisplayingText(int displayItemsCount)
        {
            displaying.Text = string.Format
                               ("{0}  ({1}/{2})", BentleyRSSResourceManager.GetLocalizedString("Displaying"),displayItemsCount, m_rssItems.Count);
        }

        /// <summary>
        /// Get items' category images that will be displayed on the left-upper corner of each item.
        /// </summary>
        private void GetCategoryImages()
        {
            // Note: Key is from RssFeedTool.GetCategoryCode(categoryStr);
            GetImage(CategoryCode.C0, "RssGeneral");
            GetImage(CategoryCode.C1, "RssReleases");
            GetImage(CategoryCode.C2, "RssNews");
            GetImage(CategoryCode.C3, "RssEducation");
            GetImage(CategoryCode.C4, "RssImportant");
        }

        /// <summary>
        /// Saves the 32x32 icon to a temp file named after the code, for example
        /// rss_category_C0.bmp, and records that path for the code. File.Delete raises no error
        /// when the file does not exist. If the icon is missing, no file is written, but the path
        /// is still recorded. For a code that is already present, the first recorded path is kept.
        /// </summary>
        private string GetImage(CategoryCode code, string searchName)
        {
            string tempPath = Path.GetTempPath() + "rss_category_" + code.ToString() + ".bmp";
            // Delete if any existing file so that it will not save to temp path for nth time.
            File.Delete(tempPath);
            // Bitmap implements IDisposable
            Bitmap bmp = BentleyRSSResourceManager.GetIconBitmapByName(searchName, new Size(32, 32)) as Bitmap;
            if (null != bmp)
                bmp.Save(tempPath, ImageFormat.Bmp);

            if (false == m_categoryImages.ContainsKey(code))
            {
                m_categoryImages.Add(code, tempPath);
            }

            return tempPath;
        }

        /// <summary>
        /// Reset Collections used for RSS items.
        /// </summary>
        public void Reset()
        {
            m_rssItems.Clear();
            m_categoryRssItems.Clear();
            m_regionRssItems.Clear();
            m_itemsCategory.Clear();
            this.ResetSortItems();
        }

        /// <summary>
        /// Reset Collections used for sorting items.
        /// </summary>
        private void ResetSortItems()
        {
            m_dateSortedItems.Clear();
            m_titleSortedItems.Clear();
            m_authorSortedItems.Clear();
            m_sortedByDateAsc = new System.Text.StringBuilder();
            m_sortedByDateDes = new System.Text.StringBuilder();
            m_sortedByTitleAsc = new System.Text.StringBuilder();
            m_sortedByTitleDes = new System.Text.StringBuilder();
            m_sortedByAuthorAsc = new System.Text.StringBuilder();
            m_sortedByAuthorDes = new System.Text.StringBuilder();
        }

        /// <summary>
        /// Reset filter indices after switching the selected filter mode.
        /// </summary>
        private void ResetFilterIndex()
        {
            this.categoryFilterCombo.SelectedIndex = -1;
            this.regionFilterCombo.SelectedIndex = -1;
        }

        /// <summary>
        /// Clean sort icons after switching the selected sorting mode.
        /// </summary>
        private void CleanSortIcons()
        {
            this.sortByDate.Image = null;
            this.sortByTitle.Image = null;
            this.sortByAuthor.Image = null;
        }

        /// <summary>
        /// Does nothing when there are no items. Otherwise it builds the date index once per item
        /// set. The ascending order follows the SortedDictionary key order. The descending order
        /// pushes those keys onto a stack, so pops come out newest first: dates 1, 3, 2 give keys
        /// 1, 2, 3, which pop as 3, 2, 1. Items that share a date keep their order from m_rssItems
        /// in both directions.
        /// </summary>
        private void SortByDate(bool isAscending)
        {
            if (1 > m_rssItems.Count)
                return;

            if (1 > m_dateSortedItems.Count)
            {
                System.DateTime key;
                foreach (RSSItem item in m_rssItems)
                {
                    key = item.pubDate;

                    if (!m_dateSortedItems.ContainsKey(key))
                        m_dateSortedItems.Add(key, new System.Collections.Generic.List<RSSItem>());

                    m_dateSortedItems[key].Add(item);
                }
            }

            if (isAscending) // from old date to recent date
            {
                // Any rendered item is far longer than one character, so a length under two means
                // this order has not been built since the last reset.
                if (2 > m_sortedByDateAsc.Length)
                {
                    foreach (System.DateTime dt in m_dateSortedItems.Keys)
                    {
                        foreach (RSSItem item in m_dateSortedItems[dt])
                        {
                            // Each item's title must already be a key in m_itemsCategory, because
                            // the dictionary indexer throws when it is not.
                            this.WriteFeedAsHtml(ref m_sortedByDateAsc, item, m_itemsCategory[item.title]);
                        }
                    }
                }
            }
            else // from recent date to old date
            {
                if (2 > m_sortedByDateDes.Length)
                {
                    // The stack is filled in ascending key order, so popping it yields the keys
                    // from newest to oldest.
                    System.Collections.Generic.Stack<DateTime> stack =
                        new System.Collections.Generic.Stack<System.DateTime>(m_dateSortedItems.Keys);
                    while (0 < stack.Count)
                    {
                        foreach (RSSItem item in m_dateSortedItems[stack.Pop()])
                        {
                            this.WriteFeedAsHtml(ref m_sortedByDateDes, item, m_itemsCategory[item.title]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Uses the title as the key, with null treated as an empty string. A repeated title gets
        /// the suffix "+title+n", where n is one counter shared by all repeats. For example, three
        /// items titled "A" and two titled "B" produce A, A+title+1, A+title+2, B and B+title+3.
        /// </summary>
        private void SortByTitle(bool isAscending)
        {
            if (1 > m_rssItems.Count)
                return;

            if (1 > m_titleSortedItems.Count)
            {
                int duplicate = 0;
                string key;

                foreach (RSSItem item in m_rssItems)
                {
                    key = item.title;
                    key = null != key ? key : string.Empty;

                    if (false == m_titleSortedItems.ContainsKey(key))
                    {
                        m_titleSortedItems.Add(key, item);
                    }
                    else
                    {
                        // Adds the suffix to the original title and increments the shared counter
                        // before formatting.
                        key = string.Format("{0}+title+{1}", key, ++duplicate);

                        // Do it again in case there are more than 2 items with the same title.
                        m_titleSortedItems.Add(key, item);
                    }
                }
            }

            this.Sort(isAscending, m_sortedByTitleAsc, m_sortedByTitleDes, m_titleSortedItems);
        }

        /// <summary>
        /// Uses the author, or the creator when the author is null or empty, and an empty string
        /// when both are null. Repeats get "+author+n" suffixes in the same way as the title index.
        /// </summary>
        private void SortByAuthor(bool isAscending)
        {
            if (1 > m_rssItems.Count)
                return;

            if (1 > m_authorSortedItems.Count)
            {
                int duplicate = 0;
                string key;

                foreach (RSSItem item in m_rssItems)
                {
                    key = !string.IsNullOrEmpty(item.author) ? item.author : item.creator;
                    key = null != key ? key : string.Empty;

                    if (false == m_authorSortedItems.ContainsKey(key))
                    {
                        m_authorSortedItems.Add(key, item);
                    }
                    else
                    {
                        key = string.Format("{0}+author+{1}", key, ++duplicate);

                        // Do it again in case there are more than 2 items with the same title.
                        m_authorSortedItems.Add(key, item);
                    }
                }
            }

            this.Sort(isAscending, m_sortedByAuthorAsc, m_sortedByAuthorDes, m_authorSortedItems);
        }

        /// <summary>
        /// Shared rendering step for the title and author sorts. Ascending order enumerates the
        /// sorted keys; descending order pops them from a stack. The builders come in as references
        /// to the cached fields' objects, and appending never replaces them, so the rendered HTML
        /// ends up in the field's builder.
        /// </summary>
        private void Sort(bool isAscending, StringBuilder ascendingContent, StringBuilder descendingContent, SortedDictionary<string, RSSItem> sortedItems)
        {
            RSSItem tempItem;

            if (isAscending)
            {
                if (2 > ascendingContent.Length)
                {
                    foreach (string key in sortedItems.Keys)
                    {
                        tempItem = sortedItems[key];
                        this.WriteFeedAsHtml(ref ascendingContent, tempItem, m_itemsCategory[tempItem.title]);
                    }
                }
            }
            else
            {
                if (2 > descendingContent.Length)
                {
                    Stack<string> stack = new Stack<string>(sortedItems.Keys);

                    while (0 < stack.Count)
                    {
                        tempItem = sortedItems[stack.Pop()];
                        this.WriteFeedAsHtml(ref descendingContent, tempItem, m_itemsCategory[tempItem.title]);
                    }
                }
            }
        }

        /// <summary>
        /// Renders an item with its own encoded title and description and no search highlighting.
        /// </summary>
        private void WriteFeedAsHtml(ref StringBuilder htmlBody, RSSItem item, string categoryDisplayStr)
        {
            this.WriteFeedAsHtmlWithTitleDescr(ref htmlBody, item, categoryDisplayStr, null, null);
        }

        /// <summary>
        /// Chooses the thumbnail by comparing the category display string, ignoring case, against
        /// the display strings of C0, C1, C3 and C4. Any other value, including null or empty, uses
        /// C2. A non-empty itemTitle or itemDescription is inserted without encoding, because
        /// search passes in text that is already encoded and carries highlight spans. Otherwise the
        /// item's own fields are HTML-encoded.
        /// </summary>
        private void WriteFeedAsHtmlWithTitleDescr(ref StringBuilder htmlBody, RSSItem item, string categoryDisplayStr, string itemTitle, string itemDescription)
        {
            string imgUrl = m_categoryImages[CategoryCode.C2];
            if (false == string.IsNullOrEmpty(categoryDisplayStr))
            {
                if (categoryDisplayStr.Equals(RssFeedTool.GetCategoryDisplayString(CategoryCode.C0.ToString()), System.StringComparison.InvariantCultureIgnoreCase))
                {
                    imgUrl = m_categoryImages[CategoryCode.C0];
                }
                else if (categoryDisplayStr.Equals(RssFeedTool.GetCategoryDisplayString(CategoryCode.C1.ToString()), System.StringComparison.InvariantCultureIgnoreCase))
                {
                    imgUrl = m_categoryImages[CategoryCode.C1];
                }
                else if (categoryDisplayStr.Equals(RssFeedTool.GetCategoryDisplayString(CategoryCode.C3.ToString()), System.StringComparison.InvariantCultureIgnoreCase))
                {
                    imgUrl = m_categoryImages[CategoryCode.C3];
                }
                else if (categoryDisplayStr.Equals(RssFeedTool.GetCategoryDisplayString(CategoryCode.C4.ToString()), System.StringComparison.InvariantCultureIgnoreCase))
                {
                    imgUrl = m_categoryImages[CategoryCode.C4];
                }
                else
                {
                    imgUrl = m_categoryImages[CategoryCode.C2];
                }
            }

            // The class names here match the rules built by GetCssStyle.
            htmlBody.Append("<div class=\"article-container\">");
            htmlBody.AppendFormat("<div class=\"article-thumb\"><img src=\"{0}\" /></div>", imgUrl);
            // target="_blank" makes a link click raise the browser's NewWindow event, which
            // WebBrowser_NewWindow turns into an external launch.
            htmlBody.AppendFormat("<div class=\"article-content\"><p class=\"article-title\"><a target=\"_blank\" href=\"{0}\">", System.Net.WebUtility.HtmlEncode(item.link));

            if (false == string.IsNullOrEmpty(itemTitle))
            {
                htmlBody.AppendFormat("{0}</a></p>", itemTitle);
            }
            else
            {
                htmlBody.AppendFormat("{0}</a></p>", System.Net.WebUtility.HtmlEncode(item.title));
            }

            if (false == string.IsNullOrEmpty(item.author))
            {
                // The author is shown after the date only when it is present; the creator is not
                // shown here.
                htmlBody.AppendFormat("<p class=\"article-date\">{0} | {1}</p>", item.pubDateString, System.Net.WebUtility.HtmlEncode(item.author));
            }
            else
            {
                htmlBody.AppendFormat("<p class=\"article-date\">{0}</p>", item.pubDateString);
            }

            if (false == string.IsNullOrEmpty(itemDescription))
            {
                htmlBody.AppendFormat("<p>{0}</p>", itemDescription);
            }
            else
            {
                htmlBody.AppendFormat("<p>{0}</p>", System.Net.WebUtility.HtmlEncode(item.description));
            }

            htmlBody.Append("</div></div>");
        }

        /// <summary>
        /// Turns root-relative img and link URLs into absolute ones by inserting the domain before
        /// the leading slash. Then it adds target="_blank" to anchors whose href follows "&lt;a "
        /// directly and does not start with '#'. For example, &lt;img src="/a.png" with domain D
        /// becomes &lt;img src="D/a.png". Because the slash is kept, the domain should not end with
        /// one. The result is trimmed.
        /// </summary>
        internal string ProcessLinkTag(string rawString, string domain)
        {
            string pattern = "(<img src=\")(/)";
            string replace = "$1" + domain + "$2";
            string result = Regex.Replace(rawString, pattern, replace, RegexOptions.IgnoreCase);

            // The optional target group lets anchors with or without target="_blank" before href
            // both get the domain inserted.
            pattern = "(<a )(target=\"_blank\" )?(href=\")(/)";
            replace = "$1$2$3" + domain + "$4";
            result = Regex.Replace(result, pattern, replace, RegexOptions.IgnoreCase);

            // Anchors that already carry target before href do not match this pattern, because it
            // requires href right after "<a ".
            pattern = "(<a )(href=\"[^#])";
            replace = "$1target=\"_blank\" $2";
            result = Regex.Replace(result, pattern, replace, RegexOptions.IgnoreCase);

            return result.Trim();
        }

        // Select all items then copy, leads to call Click_SelectAll event.
        private void CopyAllItem_Click(object sender, EventArgs e)
        {
            // SelectAll leads to highlight the whole page, but it is not an option to keep it.
            this.webBrowser1.Document.ExecCommand("SelectAll", false, null);
            this.webBrowser1.Document.ExecCommand("Copy", false, null);
            this.webBrowser1.Document.ExecCommand("Unselect", false, null);
        }

        /// <summary>
        /// Copies whatever the user has selected in the browser.
        /// </summary>
        private void CopyItem_Click(object sender, EventArgs e)
        {
            this.webBrowser1.Document.ExecCommand("Copy", false, null);
        }

        /// <summary>
        /// Writes the page without a footer.
        /// </summary>
        private void WriteDynamicHtmlDoc(string body)
        {
            WriteDynamicHtmlDoc(body, string.Empty);
        }

        /// <summary>
        /// Wraps the body in a full page with the cached CSS. The footer markup is placed before
        /// the items, so the show-all button appears above them.
        /// </summary>
        private void WriteDynamicHtmlDoc(string body, string footer)
        {
            this.webBrowser1.DocumentText =
                "<html><head>" +
                this.CssStyle +
                "</head><body ondragstart=\"return false\">" +
                footer +
                body +
                "</body></html>";
        }

        /// <summary>
        /// If user clicks the link, a separate window will be opened.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void WebBrowser_NewWindow(object sender, CancelEventArgs e)
        {
            // https://msdn.microsoft.com/en-us/library/aa767914(v=vs.85).aspx
            RegistryKey key = Registry.ClassesRoot.OpenSubKey(@"http\shell\open\command\");
            string pgmPath = key.GetValue("").ToString();
            Regex reg = new Regex("\"([^\"]+)\"");
            MatchCollection mc = reg.Matches(pgmPath);
            string targetPath = "";
            if (mc.Count > 0)
            {
                targetPath = mc[0].Groups[1].Value;
                Process.Start(targetPath, (sender as WebBrowser).StatusText);
                e.Cancel = true;
            }
        }

        /// "Show All Items" on the footer is an element that is only shown after search or filter.
        /// It is enough to add a click event handler for only first DocumentCompleted event,
        /// but it is not easy to find which is the first,unless adding an extra flag (we just do it).
        /// Motivation to bind click event here instead of SearchButton_Click is to have showAllBtn.
        private void WebBrowser_DocumentCompleted(object sender, WebBrowserDocumentCompletedEventArgs e)
        {
            // Each DocumentText assignment creates a new document, so the button is looked up
            // again after every load. The handler is attached only when the footer markup is
            // present.
            HtmlElement showAllBtn = this.webBrowser1.Document.All[m_showAllBtnID];
            if (null != showAllBtn)
            {
                showAllBtn.Click += new HtmlElementEventHandler(this.ShowAllButton_Click);
            }
        }

        /// <summary>
        /// Returns to the full list, newest first, and builds that HTML if it is not cached. It
        /// writes the page without a footer and restores the full count and the inactive filter
        /// icon. m_sortByDateAscending is left unchanged, so the next date click follows whatever
        /// state it had.
        /// </summary>
        private void ShowAllButton_Click(object sender, HtmlElementEventArgs e)
        {
            this.ResetFilterIndex();
            this.CleanSortIcons();

            this.SortByDate(false);
            this.webBrowser1.DocumentText =
                "<html><head>" +
                this.CssStyle +
                "</head><body ondragstart=\"return false\">" +
                m_sortedByDateDes.ToString() +
                "</body></html>";
            this.SetDisplayingText(m_rssItems.Count);
            this.SetFilterButtonImage(false);
        }

        /// <summary>
        /// Holds the style rules for the item layout classes, the highlight span added by search,
        /// and the footer button.
        /// </summary>
        private string GetCssStyle()
        {
            string styleStr = "<style>body {font-family: Segoe UI, Segoe, Arial; font-size: 13px;}.article-container {margin: 18px 12px 0 0; overflow: auto}.article-thumb {float: left;m argin-left: 10px;}.article-thumb img {padding-top: 2px;display: block}.article-title {font-size: 14px;font-weight: bold;color:#008be1;margin: 0px;padding: 0px;}.article-date {font-size: 11px; color:#3B4349;padding: 0px;margin: 0px;}.article-content {margin-left: 50px}a {text-decoration:none;color:#008be1;}span.highlight {background:yellow; color:#00006b;}div#footer {height:30px; width:100%; text-align:center;}input.showall {background-color: #ffffff; border:0; color: #1155cc;cursor: pointer !important;}</style>";
            return styleStr;
        }

        /// <summary>
        /// Clears the text on every click, including any hint text.
        /// </summary>
        private void SearchBox_Click(object sender, EventArgs e)
        {
            // Clean "Search" or "Enter keyword to search RSS feeds" in the textbox
            searchBox.Text = "";
        }

        /// <summary>
        /// Matches the keyword against the title and description, ignoring case. Each matching
        /// field is highlighted; a field that does not match is passed as empty, so the renderer
        /// falls back to the encoded original. Results get the C2 thumbnail because no category is
        /// passed. Afterwards the filters, sort icons and filter icon are reset and the box is
        /// cleared.
        /// </summary>
        private void SearchButton_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrEmpty(searchBox.Text))
                return;

            string keyword = searchBox.Text.ToLower();
            StringBuilder result = new StringBuilder();
            int displayItemsCount = 0;

            foreach (RSSItem item in m_rssItems)
            {
                string titleHighlightStr = "";
                string descriptionHighlightStr = "";
                if (false == string.IsNullOrEmpty(item.title))
                {
                    if (item.title.ToLower().Contains(keyword))
                    {
                        // The match is tested on the raw title, while the highlighting works on
                        // the encoded title. The extra 100 characters in the capacity leave room
                        // for the span tags.
                        titleHighlightStr = this.SetHighlightFoundText(searchBox.Text, System.Net.WebUtility.HtmlEncode(item.title), item.title.Length + 100);
                    }
                }

                if (false == string.IsNullOrEmpty(item.description))
                {
                    if (item.description.ToLower().Contains(keyword))
                    {
                        descriptionHighlightStr = this.SetHighlightFoundText(searchBox.Text, System.Net.WebUtility.HtmlEncode(item.description), item.description.Length + 100);
                    }
                }

                if (!string.IsNullOrEmpty(titleHighlightStr) || !string.IsNullOrEmpty(descriptionHighlightStr))
                {
                    this.WriteFeedAsHtmlWithTitleDescr(ref result, item, null, titleHighlightStr, descriptionHighlightStr);
                    displayItemsCount++;
                }
            }

            // When nothing matches, the localized no-result text is shown instead.
            if (1 > result.Length)
                result.Append(BentleyRSSResourceManager.GetLocalizedString("NoResultInfo"));

            // No show all button if all results are found, otherwise only part are returned and "Show All Result" should be shown
            if (displayItemsCount < m_rssItems.Count)
                this.WriteDynamicHtmlDoc(result.ToString(), this.Footer);
            else
                this.WriteDynamicHtmlDoc(result.ToString());
            this.SetDisplayingText(displayItemsCount);
            this.ResetFilterIndex();
            this.CleanSortIcons();
            this.SetFilterButtonImage(false);
            searchBox.Text = "";
        }

        /// <summary>
        /// The button's id is m_showAllBtnID and its label is the localized text followed by
        /// "&gt;&gt;".
        /// </summary>
        private string GetFooter()
        {
            return string.Format("<div id= \"footer\"><input class =\"showall\" type=\"button\" id=\"{0}\" value =\"{1} >>\"/></div>",
                                m_showAllBtnID, BentleyRSSResourceManager.GetLocalizedString("ShowAllText"));
        }

        /// <summary>
        /// Wraps each case-insensitive occurrence of foundText in a highlight span, copying the
        /// original text so its casing is kept. For each hit it finds the next '&lt;' and the next
        /// '&gt;'. If '&gt;' comes first, the hit lies inside a tag, so the text is copied up to
        /// that '&lt;' and the search resumes there. For example, "a cat" with "cat" has no tags,
        /// both searches give -1, and the result is a &lt;span
        /// class="highlight"&gt;cat&lt;/span&gt;.
        /// </summary>
        private string SetHighlightFoundText(string foundText, string original, int resultLength)
        {
            String content = original.ToLower();
            String keyword = foundText.ToLower();
            int foundTextLen = foundText.Length;
            int startIndex = 0;
            char tagStart = '<';
            char tagEnd = '>';
            int keywordIndex, tagCounter;
            int found = content.IndexOf(keyword);

            System.Text.StringBuilder result = new System.Text.StringBuilder(resultLength);

            while (found >= 0)
            {
                tagCounter = content.IndexOf(tagStart, found);
                keywordIndex = content.IndexOf(tagEnd, found);

                // When no '<' follows the hit, tagCounter is -1 and this test fails, so the hit is
                // highlighted.
                if (keywordIndex < tagCounter)  // keyword lies inside a tag, skip to the next tag
                {
                    result.Append(original, startIndex, tagCounter - startIndex);
                    startIndex = tagCounter;
                }

                else  // keyword lies in text, highlight it
                {
                    result.Append(original, startIndex, found - startIndex);
                    result.Append(@"<span class=""highlight"">");
                    result.Append(original, found, foundTextLen);
                    result.Append("</span>");
                    startIndex = found + foundTextLen;
                }

                found = content.IndexOf(keyword, startIndex);
            }

            // Copies whatever follows the last highlighted or skipped position.
            result.Append(original, startIndex, original.Length - startIndex);
            return result.ToString();
        }

        /// <summary>
        /// A key value of 13 is Enter. The search button is shown as checked only while the search
        /// runs.
        /// </summary>
        private void SearchBox_KeyDown(object sender, KeyEventArgs e)
        {
            if (13 == e.KeyValue)
            {
                this.searchBtn.Checked = true;
                this.SearchButton_Click(sender, e);
                this.searchBtn.Checked = false;
            }
        }

        /// <summary>
        /// Only flips m_isFilterActive and its icon; the displayed items stay as they are.
        /// </summary>
        private void FilterSplitButton_Click(object sender, EventArgs e)
        {
            // Click arrow button to hide search icons and shows filters

            // if filters are hidden (NOT means no filters will be shown as even if the filter value is false,
            // sort filters should always be shown), show them; otherwise hide
            if (m_isFilterActive)
            {
                m_isFilterActive = false;
            }
            else
            {
                m_isFilterActive = true;
            }

            this.SetFilterButtonImage(m_isFilterActive);
        }

        /// <summary>
        /// Any drop-down item other than the date sort marks the filter as active. The active icon
        /// is shown and both combo selections are cleared on every item click.
        /// </summary>
        private void FilterSplitBtn_DropDownItemClicked(object sender, ToolStripItemClickedEventArgs e)
        {
            if (sortByDate != e.ClickedItem)
                m_isFilterActive = true;

            this.SetFilterButtonImage(true);
            this.ResetFilterIndex();
        }

        /// <summary>
        /// m_sortByDateAscending gives the order for this click and is flipped afterwards, so
        /// repeated clicks alternate. Title and author are reset to ascending for their next click.
        /// The count always shows all items, because sorting works on the whole set.
        /// </summary>
        private void SortByDate_Click(object sender, EventArgs e)
        {
            // Clean sortByTitleAscending and sortByAuthorAscending, which will make click title or author
            // to DateAscending. Otherwise, it will apear the same when first title or author click event happens.
            this.sortByTitle.Image = null;
            this.sortByAuthor.Image = null;
            this.m_sortByAuthorAscending = true;
            this.m_sortByTitleAscending = true;

            this.SortByDate(m_sortByDateAscending);

            if (m_sortByDateAscending)
            {
                this.WriteDynamicHtmlDoc(m_sortedByDateAsc.ToString());
                this.sortByDate.Image = m_upImage;
                m_sortByDateAscending = false;
            }
            else
            {
                this.WriteDynamicHtmlDoc(m_sortedByDateDes.ToString());
                this.sortByDate.Image = m_downImage;
                m_sortByDateAscending = true;
            }

            this.SetDisplayingText(m_rssItems.Count);
        }

        /// <summary>
        /// Resets the date order to false, so the next date click shows newest first, and resets
        /// author to ascending.
        /// </summary>
        private void SortByTitle_Click(object sender, EventArgs e)
        {
            this.sortByDate.Image = null;
            this.sortByAuthor.Image = null;
            this.m_sortByAuthorAscending = true;
            this.m_sortByDateAscending = false;

            this.SortByTitle(m_sortByTitleAscending);

            if (m_sortByTitleAscending)
            {
                this.WriteDynamicHtmlDoc(m_sortedByTitleAsc.ToString());
                this.sortByTitle.Image = m_upImage;
                m_sortByTitleAscending = false;
            }
            else
            {
                this.WriteDynamicHtmlDoc(m_sortedByTitleDes.ToString());
                this.sortByTitle.Image = m_downImage;
                m_sortByTitleAscending = true;
            }

            this.SetDisplayingText(m_rssItems.Count);
        }

        /// <summary>
        /// Resets the date order to false and the title order to ascending, then alternates the
        /// author order on each click.
        /// </summary>
        private void SortByAuthor_Click(object sender, EventArgs e)
        {
            this.sortByDate.Image = null;
            this.sortByTitle.Image = null;
            this.m_sortByDateAscending = false;
            this.m_sortByTitleAscending = true;

            this.SortByAuthor(m_sortByAuthorAscending);

            if (m_sortByAuthorAscending)
            {
                this.WriteDynamicHtmlDoc(m_sortedByAuthorAsc.ToString());
                this.sortByAuthor.Image = m_upImage;
                m_sortByAuthorAscending = false;
            }
            else
            {
                this.WriteDynamicHtmlDoc(m_sortedByAuthorDes.ToString());
                this.sortByAuthor.Image = m_downImage;
                m_sortByAuthorAscending = true;
            }

            this.SetDisplayingText(m_rssItems.Count);
        }

        /// <summary>
        /// Filter the RSS items with regions after choosing an item from the combo box
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void RegionFilterCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            CleanSortIcons();
            object item = (sender as ToolStripComboBox).SelectedItem;
            if (null == item)
                return;

            string itemStr = item.ToString();
            // Removes the count suffix: "West  (3)" is cut before the last '(' to "West  ", and
            // the trailing spaces are trimmed to "West".
            itemStr = itemStr.Substring(0, itemStr.LastIndexOf('(')).TrimEnd(' ');

            if (m_regionRssItems.ContainsKey(itemStr))
            {
                System.Text.StringBuilder html = new System.Text.StringBuilder();

                foreach (RSSItem item2 in m_regionRssItems[itemStr])
                {
                    this.WriteFeedAsHtml(ref html, item2, m_itemsCategory.ContainsKey(item2.title) ? m_itemsCategory[item2.title] : null);
                }

                this.WriteDynamicHtmlDoc(html.ToString(), this.Footer);
                this.SetDisplayingText(m_regionRssItems[itemStr].Count);
                this.SetFilterButtonImage(true);
            }

            // Reset categoryFilterCombo
            this.categoryFilterCombo.SelectedIndex = -1;
        }

        /// <summary>
        /// Filter the RSS items with category after choosing an item from the combo box
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void CategoryFilterCombo_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Mirror of the region handler, using m_categoryRssItems and clearing the region combo
            // instead.
            this.CleanSortIcons();
            object item = (sender as ToolStripComboBox).SelectedItem;
            if (null == item)
                return;

            string itemStr = item.ToString();
            itemStr = itemStr.Substring(0, itemStr.LastIndexOf('(')).TrimEnd(' ');

            if (m_categoryRssItems.ContainsKey(itemStr))
            {
                System.Text.StringBuilder html = new System.Text.StringBuilder();

                foreach (RSSItem item2 in m_categoryRssItems[itemStr])
                {
                    this.WriteFeedAsHtml(ref html, item2, m_itemsCategory.ContainsKey(item2.title) ? m_itemsCategory[item2.title] : null);
                }

                this.WriteDynamicHtmlDoc(html.ToString(), this.Footer);
                this.SetDisplayingText(m_categoryRssItems[itemStr].Count);
                this.SetFilterButtonImage(true);
            }

            // Reset regionFilterCombo
            this.regionFilterCombo.SelectedIndex = -1;
        }

        /// <summary>
        /// The base control throws, so a subclass must override this handler for the settings
        /// button to work.
        /// </summary>
        protected virtual void SettingsButton_Click(object sender, EventArgs e)
        {
            throw new System.InvalidOperationException
                    ("You should use either RssReaderUserControl or the MicroStation-implemented subclass of this control.");
        }

        #region BackgroundWorker event handlers
        /// <summary>
        /// Runs on the worker thread. It stops early when a one-shot refresh has cancelled this run
        /// or the control is being disposed. Offline, it waits three seconds and queues the
        /// localized offline text. Online, it reads the subscribed feeds; with none, it returns
        /// with the collections left empty. Otherwise each feed is loaded under m_itemsLock into
        /// the shared collections, and progress is reported after each one.
        /// </summary>
        private void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e)
        {
            if (m_endUpdateThread || m_endAllThreads || this.Disposing || this.IsDisposed)
                return;

            BackgroundWorker worker = sender as BackgroundWorker;

            if (!worker.CancellationPending && !e.Cancel)
            {
                lock (m_itemsLock)
                {
                    // The collections are cleared under the lock so that a redraw on the UI thread
                    // never sees them half cleared.
                    this.Reset();
                }

                if (!m_isOnline)
                {
                    // Add delay in case of entering offline mode
                    Thread.Sleep(this.DELAY_TIME);

                    // Add text
                    string quickstartFile = BentleyRSSResourceManager.GetLocalizedString("NoConnectInfo");
                    if (this.IsHandleCreated)
                        this.BeginInvoke((MethodInvoker)delegate() { this.WriteDynamicHtmlDoc(quickstartFile); });
                    return;
                }

                SubscribedRSSFeeds subscribedFeeds = Utilities.DeserializeSubscribedFeeds();
                if (null == subscribedFeeds || null == subscribedFeeds.Outlines || 1 > subscribedFeeds.Outlines.Count)
                    return;

                int totalItemsCount = 0;
                string feedUrl;
                foreach (Outline outline in subscribedFeeds.Outlines)
                {
                    // Checked before every feed, so a one-shot refresh, going offline or Dispose
                    // stops the run between feeds.
                    if (!m_isOnline || m_endUpdateThread || m_endAllThreads || this.Disposing || this.IsDisposed)
                        return;

                    feedUrl = Utilities.GetOutlineUrl(outline);

                    lock (m_itemsLock)
                    {
                        RssFeedReader.Instance.LoadRSSUrlDirectly(feedUrl,
                                                            outline.Category,
                                                            outline.Region,
                                                            m_regionRssItems,
                                                            m_categoryRssItems,
                                                            m_itemsCategory,
                                                            m_rssItems);
                    }
                    // Uses integer percent: with 3 feeds the reports are 33, 66 and 100, so the
                    // view is redrawn after each feed.
                    worker.ReportProgress(++totalItemsCount * 100 / subscribedFeeds.Outlines.Count);
                }
            }
        }

        /// <summary>
        /// Raised on the thread that started the run, which is the UI thread when m_updator queued
        /// it. It clears the cached sort HTML so the next render uses the items loaded so far, then
        /// queues ShowRssFeeds.
        /// </summary>
        private void BackgroundWorker_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            if (!m_isOnline || m_endUpdateThread || m_endAllThreads || this.Disposing || this.IsDisposed)
                return;

            this.ResetSortItems();
            this.ShowRssFeedsCrossThread();
        }

        #endregion

        /// <summary>
        /// Clips drawing to a rectangle one pixel narrower and shorter than the strip.
        /// </summary>
        private void ToolStrip_Paint(object sender, PaintEventArgs e)
        {
            // Hid two top line in order to make it looks like in editing mode
            Rectangle r = new Rectangle(0, 0, toolStrip1.Width - 1, toolStrip1.Height - 1);
            e.Graphics.SetClip(r);
        }

        #region Private Propoties
        /// <summary>
        /// Built once from GetCssStyle and then reused.
        /// </summary>
        private string CssStyle
        {
            get
            {
                if (String.IsNullOrEmpty(m_cssStyle))
                    m_cssStyle = GetCssStyle();

                return m_cssStyle;
            }
        }

        /// <summary>
        /// Built once from GetFooter, so the localized label is read only the first time.
        /// </summary>
        private string Footer
        {
            get
            {
                if (String.IsNullOrEmpty(m_footer))
                    m_footer = GetFooter();

                return m_footer;
            }
        }
        #endregion
        #region Component Designer generated optionsCode
        /// <summary> Clean up any resources being used.</summary>
        protected override void Dispose(bool disposing)
        {
            if (null != m_backgroundWorker)
                m_backgroundWorker.CancelAsync();
            m_endAllThreads = true;
            m_autoResetEvent.Set();
            if (null != m_threadPersistent)
                m_threadPersistent.Join();

            if (disposing && (null != components))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the optionsCode editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(RssReader));
            this.panel1 = new System.Windows.Forms.Panel();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
            this.toolStrip1 = new Bentley.RSS.Controls.ToolStripEx();
            this.searchBtn = new System.Windows.Forms.ToolStripButton();
            this.filterSplitBtn = new System.Windows.Forms.ToolStripSplitButton();
            this.displaying = new System.Windows.Forms.ToolStripTextBox();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.sortBy = new System.Windows.Forms.ToolStripTextBox();
            this.sortByDate = new System.Windows.Forms.ToolStripMenuItem();
            this.sortByTitle = new System.Windows.Forms.ToolStripMenuItem();
            this.sortByAuthor = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator2 = new System.Windows.Forms.ToolStripSeparator();
            this.filterByRegion = new System.Windows.Forms.ToolStripTextBox();
            this.regionFilterCombo = new System.Windows.Forms.ToolStripComboBox();
            this.filterByCategory = new System.Windows.Forms.ToolStripTextBox();
            this.categoryFilterCombo = new System.Windows.Forms.ToolStripComboBox();
            this.settingsBtn = new System.Windows.Forms.ToolStripButton();
            this.searchBox = new Bentley.RSS.Controls.TextBoxEx();
            this.webBrowser1 = new System.Windows.Forms.WebBrowser();
            this.toolStripTextBox1 = new System.Windows.Forms.ToolStripTextBox();
            this.panel1.SuspendLayout();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            this.tableLayoutPanel1.SuspendLayout();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.Controls.Add(this.splitContainer1);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            this.panel1.TabStop = true;
            // 
            // splitContainer1
            // 
            resources.ApplyResources(this.splitContainer1, "splitContainer1");
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer1.Name = "splitContainer1";
            // 
            // splitContainer1.Panel1
            // 
            this.splitContainer1.Panel1.Controls.Add(this.tableLayoutPanel1);
            // 
            // splitContainer1.Panel2
            // 
            this.splitContainer1.Panel2.Controls.Add(this.webBrowser1);
            // 
            // tableLayoutPanel1
            // 
            resources.ApplyResources(this.tableLayoutPanel1, "tableLayoutPanel1");
            this.tableLayoutPanel1.Controls.Add(this.toolStrip1, 1, 0);
            this.tableLayoutPanel1.Controls.Add(this.searchBox, 0, 0);
            this.tableLayoutPanel1.GrowStyle = System.Windows.Forms.TableLayoutPanelGrowStyle.FixedSize;
            this.tableLayoutPanel1.Name = "tableLayoutPanel1";
            this.tableLayoutPanel1.TabStop = true;
            // 
            // toolStrip1
            // 
            this.toolStrip1.BackColor = System.Drawing.SystemColors.Window;
            resources.ApplyResources(this.toolStrip1, "toolStrip1");
            this.toolStrip1.GripMargin = new System.Windows.Forms.Padding(0);
            this.toolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.searchBtn,
            this.filterSplitBtn,
            this.settingsBtn});
            this.toolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow;
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.Stretch = true;
            this.toolStrip1.TabStop = true;
            // 
            // searchBtn
            // 
            this.searchBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.searchBtn, "searchBtn");
            this.searchBtn.Margin = new System.Windows.Forms.Padding(0, 0, 5, 0);
            this.searchBtn.Name = "searchBtn";
            this.searchBtn.Tag = "";
            // 
            // filterSplitBtn
            // 
            this.filterSplitBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.filterSplitBtn.DropDownButtonWidth = 10;
            this.filterSplitBtn.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.displaying,
            this.toolStripSeparator1,
            this.sortBy,
            this.sortByDate,
            this.sortByTitle,
            this.sortByAuthor,
            this.toolStripSeparator2,
            this.filterByRegion,
            this.regionFilterCombo,
            this.filterByCategory,
            this.categoryFilterCombo});
            resources.ApplyResources(this.filterSplitBtn, "filterSplitBtn");
            this.filterSplitBtn.Margin = new System.Windows.Forms.Padding(5, 0, 5, 0);
            this.filterSplitBtn.Name = "filterSplitBtn";
            this.filterSplitBtn.Tag = "";
            this.filterSplitBtn.ButtonClick += new System.EventHandler(this.FilterSplitButton_Click);
            this.filterSplitBtn.DropDownItemClicked += new System.Windows.Forms.ToolStripItemClickedEventHandler(this.FilterSplitBtn_DropDownItemClicked);
            // 
            // displaying
            // 
            this.displaying.BackColor = System.Drawing.SystemColors.Window;
            this.displaying.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.displaying, "displaying");
            this.displaying.Name = "displaying";
            this.displaying.ReadOnly = true;
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            resources.ApplyResources(this.toolStripSeparator1, "toolStripSeparator1");
            // 
            // sortBy
            // 
            this.sortBy.BackColor = System.Drawing.SystemColors.Window;
            this.sortBy.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.sortBy, "sortBy");
            this.sortBy.Name = "sortBy";
            this.sortBy.ReadOnly = true;
            // 
            // sortByDate
            // 
            this.sortByDate.Name = "sortByDate";
            resources.ApplyResources(this.sortByDate, "sortByDate");
            this.sortByDate.Click += new System.EventHandler(this.SortByDate_Click);
            // 
            // sortByTitle
            // 
            this.sortByTitle.Name = "sortByTitle";
            resources.ApplyResources(this.sortByTitle, "sortByTitle");
            this.sortByTitle.Click += new System.EventHandler(this.SortByTitle_Click);
            // 
            // sortByAuthor
            // 
            this.sortByAuthor.Name = "sortByAuthor";
            resources.ApplyResources(this.sortByAuthor, "sortByAuthor");
            this.sortByAuthor.Click += new System.EventHandler(this.SortByAuthor_Click);
            // 
            // toolStripSeparator2
            // 
            this.toolStripSeparator2.Name = "toolStripSeparator2";
            resources.ApplyResources(this.toolStripSeparator2, "toolStripSeparator2");
            // 
            // filterByRegion
            // 
            this.filterByRegion.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.filterByRegion, "filterByRegion");
            this.filterByRegion.Name = "filterByRegion";
            // 
            // regionFilterCombo
            // 
            this.regionFilterCombo.AutoToolTip = true;
            this.regionFilterCombo.DropDownHeight = 60;
            this.regionFilterCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple;
            resources.ApplyResources(this.regionFilterCombo, "regionFilterCombo");
            this.regionFilterCombo.Name = "regionFilterCombo";
            this.regionFilterCombo.Sorted = true;
            this.regionFilterCombo.SelectedIndexChanged += new System.EventHandler(this.RegionFilterCombo_SelectedIndexChanged);
            // 
            // filterByCategory
            // 
            this.filterByCategory.BackColor = System.Drawing.SystemColors.Window;
            this.filterByCategory.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.filterByCategory, "filterByCategory");
            this.filterByCategory.Name = "filterByCategory";
            this.filterByCategory.ReadOnly = true;
            // 
            // categoryFilterCombo
            // 
            this.categoryFilterCombo.AutoToolTip = true;
            this.categoryFilterCombo.DropDownHeight = 60;
            this.categoryFilterCombo.DropDownStyle = System.Windows.Forms.ComboBoxStyle.Simple;
            resources.ApplyResources(this.categoryFilterCombo, "categoryFilterCombo");
            this.categoryFilterCombo.Name = "categoryFilterCombo";
            this.categoryFilterCombo.Sorted = true;
            this.categoryFilterCombo.SelectedIndexChanged += new System.EventHandler(this.CategoryFilterCombo_SelectedIndexChanged);
            // 
            // settingsBtn
            // 
            this.settingsBtn.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            resources.ApplyResources(this.settingsBtn, "settingsBtn");
            this.settingsBtn.Margin = new System.Windows.Forms.Padding(5, 0, 0, 0);
            this.settingsBtn.Name = "settingsBtn";
            this.settingsBtn.Tag = "";
            this.settingsBtn.Click += new System.EventHandler(this.SettingsButton_Click);
            // 
            // searchBox
            // 
            this.searchBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.searchBox.BorderColor = System.Drawing.Color.LightGray;
            this.searchBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.searchBox, "searchBox");
            this.searchBox.ForeColor = System.Drawing.SystemColors.GrayText;
            this.searchBox.HotColor = System.Drawing.SystemColors.Highlight;
            this.searchBox.Name = "searchBox";
            this.searchBox.Tag = "";
            this.searchBox.Click += new System.EventHandler(this.SearchBox_Click);
            this.searchBox.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SearchBox_KeyDown);
            // 
            // webBrowser1
            // 
            resources.ApplyResources(this.webBrowser1, "webBrowser1");
            this.webBrowser1.MinimumSize = new System.Drawing.Size(20, 20);
            this.webBrowser1.Name = "webBrowser1";
            this.webBrowser1.TabStop = false;
            // 
            // toolStripTextBox1
            // 
            this.toolStripTextBox1.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest;
            this.toolStripTextBox1.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.RecentlyUsedList;
            this.toolStripTextBox1.AutoToolTip = true;
            this.toolStripTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.toolStripTextBox1, "toolStripTextBox1");
            this.toolStripTextBox1.ForeColor = System.Drawing.SystemColors.GrayText;
            this.toolStripTextBox1.Margin = new System.Windows.Forms.Padding(0, 0, 5, 0);
            this.toolStripTextBox1.Name = "toolStripTextBox1";
            this.toolStripTextBox1.Tag = "";
            this.toolStripTextBox1.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SearchBox_KeyDown);
            this.toolStripTextBox1.Click += new System.EventHandler(this.SearchBox_Click);
            // 
            // RssReader
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Window;
            this.Controls.Add(this.panel1);
            this.Name = "RssReader";
            this.panel1.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            this.splitContainer1.ResumeLayout(false);
            this.tableLayoutPanel1.ResumeLayout(false);
            this.tableLayoutPanel1.PerformLayout();
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);

        }
        #endregion

        private Panel panel1;
        private WebBrowser webBrowser1;
        private ToolStripButton settingsBtn;
        private ToolStripSplitButton filterSplitBtn;
        private ToolStripButton searchBtn;
        /// <summary>
        /// Wired to the same search handlers as searchBox.
        /// </summary>
        private ToolStripTextBox toolStripTextBox1;
        private ToolStripEx toolStrip1;
        private TableLayoutPanel tableLayoutPanel1;
        private TextBoxEx searchBox;
        private SplitContainer splitContainer1;
        private ToolStripSeparator toolStripSeparator1;
        private ToolStripTextBox sortBy;
        /// <summary>
        /// Set as the split button's default item in Initialize.
        /// </summary>
        private ToolStripMenuItem sortByDate;
        private ToolStripMenuItem sortByTitle;
        private ToolStripMenuItem sortByAuthor;
        private ToolStripSeparator toolStripSeparator2;
        private ToolStripTextBox filterByCategory;
        private ToolStripComboBox categoryFilterCombo;
        /// <summary>
        /// Read-only text that SetDisplayingText fills with the shown and total counts.
        /// </summary>
        private ToolStripTextBox displaying;
        private ToolStripTextBox filterByRegion;
        private ToolStripComboBox regionFilterCombo;
    }
}
