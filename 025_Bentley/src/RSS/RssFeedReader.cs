/*
 * Reads subscribed RSS feeds, filters their items and groups them by display category and region.
 * ProcessRSSFeeds loads the subscription list and fetches each feed through LoadRSSUrlDirectly
 * into one shared item list, raising OnRSSFeedProcessEventHandler after every feed.
 * LoadRSSUrlDirectly drops links to unwanted site sections and shortens descriptions. It then
 * routes each item by its categories: items in the old category format go through
 * AddOldCategoryRegionItem and AddOldRegionItem, and the rest go straight to AddDisplayItem. The
 * optional dictionaries receive items bucketed per category and per region, plus a
 * title-to-category map, and every addition skips duplicates.
 */
using System;
using System.Collections.Generic;
using System.Linq; 
using System.Text.RegularExpressions; 

namespace Bentley.RSS  
{
    public class RssFeedReader : IRssFeedReader
    {
        private static RssFeedReader s_reader;

        /// <summary>
        /// Creates the shared reader on first access and returns that same object on later
        /// accesses.
        /// </summary>
        public static RssFeedReader Instance
        {
            get
            {
                if (s_reader == null)
                {
                    s_reader = new RssFeedReader();
                }
                return s_reader;
            }
        }

        public void InitializeRSS()
        { }
        
        /// <summary>
        /// Every feed appends to the same itemList, so each event carries all items gathered so
        /// far, not only those of the current feed. The dictionaries are passed as null, so only
        /// the flat list is filled, and the old-category region branch in LoadRSSUrlDirectly is
        /// never taken from here.
        /// </summary>
        public void ProcessRSSFeeds()
        {
            List<RSSItem> itemList = new List<RSSItem>();
            SubscribedRSSFeeds subscribedFeeds = Utilities.DeserializeSubscribedFeeds();
            // When the subscription list is missing or empty, nothing is fetched and no event is
            // raised.
            if (null != subscribedFeeds && null != subscribedFeeds.Outlines && 0 < subscribedFeeds.Outlines.Count)
            {
                foreach (Outline feed in subscribedFeeds.Outlines)
                {
                    string OutlineUrl = Utilities.GetOutlineUrl(feed);
                    LoadRSSUrlDirectly(OutlineUrl, feed.Category, feed.Region, itemList);
                    OnRSSFeedProcessing(new RSSEventArgs(itemList));
                }
            }
        }

        /// <summary>
        /// Called when [RSS feed processing].
        /// </summary>
        /// <param name="e">The e.</param>
        internal virtual void OnRSSFeedProcessing(RSSEventArgs e)
        {
            if (null != OnRSSFeedProcessEventHandler)
            {
                OnRSSFeedProcessEventHandler(this, e);
            }
        }

        /// <summary>
        /// Occurs when [on RSS feed process event handler].
        /// </summary>
        public event EventHandler<RSSEventArgs> OnRSSFeedProcessEventHandler;

        /// <summary>
        /// Loads the RSS URL directly.
        /// </summary>
        /// <param name="url">The URL.</param>
        private void LoadRSSUrlDirectly(string url, string categories, string regions, List<RSSItem> itemList)
        {
            LoadRSSUrlDirectly(url, categories, regions, null, null, null, itemList);
        }
        
        /// <summary>
        /// Loads the RSS URL directly.
        /// </summary>
        /// <param name="url">The URL.</param>
        internal void LoadRSSUrlDirectly(string url, string categories, string regions
            , Dictionary<string, List<RSSItem>> regionRssItems, Dictionary<string, List<RSSItem>> categoryRssItems
            , Dictionary<string, string> itemsCategory, List<RSSItem> itemList)
        {
            // An empty URL, or a feed that fails to deserialize or has no channel, yields no items
            // and leaves every collection untouched.
            if (string.IsNullOrEmpty(url))
            {
                return;
            }
            RSSXML rss = Utilities.DeserializeFromUrl(url);
            if (null == rss || null == rss.Channel)
            {
                return;
            }

            foreach (RSSItem item in rss.Channel.Items)
            {
                // if we are doing an application query like item/f/1.xml, only include links that are products or tips.
                // don't include links to community, ustation, etc. 
                int indexRss = url.IndexOf("/rss", StringComparison.InvariantCultureIgnoreCase);
                // Filtering applies only when the URL contains "/rss". For example, url "A/rss/x"
                // gives the root "A". A link "A/b/post" leaves "/b/post", which matches and is
                // kept, while "A/forum/1" leaves "/forum/1" and is skipped. Links outside the
                // root, or no longer than it, pass unfiltered.
                if (-1 < indexRss)
                {
                    string rootLink = url.Substring(0, indexRss);
                    if (rootLink.Length < item.link.Length && item.link.StartsWith(rootLink, StringComparison.InvariantCultureIgnoreCase))
                    {
                        string subLink = item.link.Substring(rootLink.Length);
                        // Accepts a single letter among f, b, w, m, i and c, or the word tags,
                        // between slashes, ignoring case.
                        string pattern = @"^(/([fbwmic]|(tags))/)";
                        Regex regex = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.CultureInvariant);
                        if(!regex.IsMatch(subLink))
                        {
                            continue;
                        }
                    }
                }
                // reduces the content of description
                item.description = GetRestrictedString(item.description, 500);

                // Uncategorized items are added before the IsDislayItem check, so that filter
                // never applies to them, and they are recorded with a null category.
                if (1 > item.Categories.Count)
                {//no category
                    AddDisplayItem(item, itemsCategory, itemList);
                    continue;
                }

                if (!RssFeedTool.IsDislayItem(item))
                {
                    continue;
                }

                // The filter is a plain string tested with Contains, so matching is by substring:
                // a filter "Tips,News" also accepts a category "Tip".
                if (!string.IsNullOrEmpty(categories))
                {//specified category 
                    // Old-format items are decoded from their first category entry only, then
                    // matched against the filter after mapping to display categories.
                    if (RssFeedTool.IsOldCategory(item))
                    {
                        List<string> regionList = new List<string>();
                        List<string> categoryList = new List<string>();
                        RssFeedTool.GetDisplayRegionAndCategory(item.Categories[0], regionList, categoryList);
                        AddOldCategoryRegionItem(regionList, categories, item, categoryRssItems, itemsCategory, itemList
                            , categoryList, regions, regionRssItems);
                        continue;
                    }

                    foreach (string category in item.Categories)
                    {
                        if(categories.Contains(category))
                        {
                            AddDisplayItem(category, item, categoryRssItems, itemsCategory, itemList);
                        }
                    }                    
                }
                else if(null != regionRssItems && null != categoryRssItems && RssFeedTool.IsOldCategory(item))
                {
                    // Reached only when there is no category filter and both dictionaries are
                    // supplied. The item is bucketed under each accepted region first and then
                    // under each mapped category.
                    List<string> categoryList = new List<string>();
                    List<string> regionList = new List<string>();
                    RssFeedTool.GetDisplayRegionAndCategory(item.Categories[0], categoryList, regionList);

                    AddOldRegionItem( ref regionList, ref regions, ref regionRssItems, item);

                    AddOldCategoryItem(categoryList, item, categoryRssItems, itemsCategory, itemList, regionList, regions, regionRssItems);
                    continue;
                }
                else
                {//there is no categories specified 
                    // Without a filter, every category becomes a bucket, while itemsCategory keeps
                    // only the first category seen for each title.
                    foreach (string category in item.Categories)
                    {
                        AddDisplayItem(category, item, categoryRssItems, itemsCategory, itemList);
                    }
                }
            }
        }

        /// <summary>
        /// Passes a null filter, so every valid mapped category is added and regions are not
        /// consulted at this step.
        /// </summary>
        private void AddOldCategoryItem(List<string> categoryList, RSSItem item, Dictionary<string, List<RSSItem>> categoryRssItems
            , Dictionary<string, string> itemsCategory, List<RSSItem> itemList
            , List<string> regionList, string regions, Dictionary<string, List<RSSItem>> regionRssItems)
        {
            AddOldCategoryRegionItem(categoryList, null, item, categoryRssItems, itemsCategory, itemList, regionList, regions, regionRssItems);
        }

        /// <summary>
        /// Each old category string becomes a CategoryCode, and codes that are Invalid or missing
        /// from CategoryCodeMap are ignored. The code is replaced by its Old2NewCategoryMap entry
        /// when one exists, and CategoryCodeMap then gives the display name used as the bucket key.
        /// </summary>
        private void AddOldCategoryRegionItem(List<string> categoryList, string categories, RSSItem item, Dictionary<string, List<RSSItem>> categoryRssItems
            , Dictionary<string, string> itemsCategory, List<RSSItem> itemList
            , List<string> regionList, string regions, Dictionary<string, List<RSSItem>> regionRssItems)
        {
            if (categoryList.Count < 1)
            {
                return;
            }

            foreach (string oldCategory in categoryList)
            {
                CategoryCode categoryCode = RssFeedTool.GetCategoryCode(oldCategory);
                if (CategoryCode.Invalid != categoryCode && RssFeedTool.CategoryCodeMap.ContainsKey(categoryCode.ToString()))
                {
                    string displayCategoryCode = RssFeedTool.Old2NewCategoryMap.ContainsKey(categoryCode.ToString()) ?
                    RssFeedTool.Old2NewCategoryMap[categoryCode.ToString()] : categoryCode.ToString();

                    string displayCategoy = RssFeedTool.CategoryCodeMap[displayCategoryCode];

                    // With a filter, the item is added when the filter contains the display name
                    // or code and either the item has no regions or at least one region is
                    // accepted. The region call also fills regionRssItems, and because of
                    // short-circuiting this happens only for categories that matched.
                    if(!string.IsNullOrEmpty(categories))
                    {
                        if((categories.Contains(displayCategoy) || categories.Contains(displayCategoryCode))
                            && (1 > regionList.Count ||  AddOldRegionItem(ref regionList, ref regions, ref regionRssItems, item)))
                        {
                            AddDisplayItem(displayCategoy, item, categoryRssItems, itemsCategory, itemList);
                        }
                    }
                    else
                    {
                        AddDisplayItem(displayCategoy, item, categoryRssItems, itemsCategory, itemList);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when the item was handed to AddRegionItem for at least one region: every
        /// region if regions is empty, otherwise those whose code text occurs in regions. The
        /// result is true even if nothing was stored, for example when regionRssItems is null or a
        /// code is Invalid.
        /// </summary>
        private bool AddOldRegionItem(ref List<string> regionList, ref string regions, ref Dictionary<string, List<RSSItem>> regionRssItems , RSSItem item)
        {
            if(regionList.Count  < 1)
            {
                return false;
            }
            bool isExited = false;
            foreach (string region in regionList)
            {
                RegionCode regionCode = RssFeedTool.GetRegionCode(region);
                if (!string.IsNullOrEmpty(regions))
                {
                    if (regions.Contains(regionCode.ToString()))
                    {
                        AddRegionItem(ref regionRssItems, regionCode, item);
                        isExited = true;
                    }
                }
                else
                {
                    AddRegionItem(ref regionRssItems, regionCode, item);
                    isExited = true;
                }
            }
            return isExited;
        }

        private void AddRegionItem(ref Dictionary<string, List<RSSItem>> regionRssItems, RegionCode rcode, RSSItem item)
        {
            if (null != regionRssItems && RegionCode.Invalid != rcode)
            {
                // The Invalid check above keeps Invalid out of this RegionCodeMap lookup.
                string key = RssFeedTool.RegionCodeMap[rcode];
                if (!regionRssItems.ContainsKey(key))
                {
                    regionRssItems.Add(key, new List<RSSItem>());
                }
                if (!regionRssItems[key].Contains(item))
                {
                    regionRssItems[key].Add(item);
                }
            } 
        } 

        /// <summary>
        /// Adds the item to three optional views. The first is the per-category bucket, skipped for
        /// a null or empty category. The second is the title-to-category map, which keeps the first
        /// category seen for a title. The third is the flat itemList. Lists are checked with
        /// Contains, so repeated calls for one item do not duplicate it.
        /// </summary>
        private void AddDisplayItem(string categoryDisplayStr, RSSItem item, Dictionary<string, List<RSSItem>> categoryRssItems
            , Dictionary<string, string> itemsCategory, List<RSSItem> itemList)
        {
            // Any ArgumentException is swallowed, including the ArgumentNullException a dictionary
            // raises for a null title used as a key. When one occurs, the remaining steps of this
            // call are skipped.
            try
            {
                if (!string.IsNullOrEmpty(categoryDisplayStr) && null != categoryRssItems)
                {
                    if (!categoryRssItems.ContainsKey(categoryDisplayStr))
                    {
                        categoryRssItems.Add(categoryDisplayStr, new List<RSSItem>());
                    }
                    if (!categoryRssItems[categoryDisplayStr].Contains(item))
                    {
                        categoryRssItems[categoryDisplayStr].Add(item);
                    }
                }
                if (null != itemsCategory && !itemsCategory.ContainsKey(item.title))
                {
                    itemsCategory.Add(item.title, categoryDisplayStr);
                }
                if (!itemList.Contains(item))
                {
                    itemList.Add(item);
                }
            }
            catch (ArgumentException)
            {

            }
        }

        /// <summary>
        /// Used for items without categories: only itemsCategory and itemList are touched, with a
        /// null category recorded.
        /// </summary>
        private void AddDisplayItem(RSSItem item, Dictionary<string, string> itemsCategory, List<RSSItem> itemList)
        {
            AddDisplayItem(null, item, null, itemsCategory, itemList);
        }

        /// <summary>
        /// Strips markup and collapses whitespace before measuring, then cuts at the first
        /// separator at or after restrictedLength. For example, "Hello world again" with length 5
        /// finds the space at index 5 and gives "Hello...". If no separator follows, the cut falls
        /// exactly at restrictedLength.
        /// </summary>
        internal string GetRestrictedString(string rawString, int restrictedLength)
        {
            string pattern = @"(<[^>]+>)";
            Regex regex = new Regex(pattern);
            // Each tag becomes a space so the words on either side stay separated, and null input
            // is treated as empty.
            string result = regex.Replace(rawString ?? string.Empty, @" ");
            result = Regex.Replace(result, @"\s+", " ", RegexOptions.Multiline);
            if (result.Length > restrictedLength)
            {
                int index = result.IndexOfAny(new char[] { ' ', ',', '.', ':', ';', '\r', '\n' }, restrictedLength);
                index = (-1 == index) ? restrictedLength : index;
                result = result.Substring(0, (result.Length < restrictedLength) ? result.Length : index) + "...";
            }
            return result.Trim();
        }
    }
}
