namespace Bentley.RSS
{
    using System;

    /// <summary>
    /// IRssFeedReader interface
    /// </summary>
    public interface IRssFeedReader
    {
        /// <summary>
        /// Initializes the RSS.
        /// </summary>
        void InitializeRSS();

        /// <summary>
        /// Processes the RSS feeds.
        /// </summary>
        void ProcessRSSFeeds(); 

        /// <summary>
        /// Occurs when [on RSS feed process event handler].
        /// </summary>
        event EventHandler<RSSEventArgs> OnRSSFeedProcessEventHandler;
    }
}
