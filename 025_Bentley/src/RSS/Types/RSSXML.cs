namespace Bentley.RSS
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Xml.Serialization;

    /// <summary>
    /// An RSS 2.0 document: the root element and its channel.
    /// </summary>
    [XmlRoot("rss")]
    public class RSSXML
    {
        [XmlElement("channel")]
        public RSSChannel Channel;
    }

    /// <summary>
    /// The channel of an RSS document and its items.
    /// </summary>
    public class RSSChannel
    {
        [XmlElement("item")]
        public List<RSSItem> Items = new List<RSSItem>();
    }

    /// <summary>
    /// One item of an RSS feed. The lower-case names are the element names of RSS 2.0.
    /// </summary>
    public class RSSItem
    {
        public string title;
        public string link;
        public string description;
        public string author;

        [XmlElement("creator", Namespace = "http://purl.org/dc/elements/1.1/")]
        public string creator;

        /// <summary>The publication date as the feed writes it (RFC 822).</summary>
        [XmlElement("pubDate")]
        public string pubDateString;

        [XmlElement("category")]
        public List<string> Categories = new List<string>();

        /// <summary>The publication date read from pubDateString; DateTime.MinValue when it has none or can't be read.</summary>
        [XmlIgnore]
        public DateTime pubDate
        {
            get
            {
                DateTime date;
                if (string.IsNullOrEmpty(pubDateString))
                {
                    return DateTime.MinValue;
                }
                // RFC 822 zones such as "GMT" or "+0000" are what DateTime parses; named US zones are dropped.
                string s = pubDateString.Trim();
                if (DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, out date))
                {
                    return date;
                }
                int lastSpace = s.LastIndexOf(' ');
                if (0 < lastSpace && DateTime.TryParse(s.Substring(0, lastSpace), CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
                {
                    return date;
                }
                return DateTime.MinValue;
            }
        }
    }
}
