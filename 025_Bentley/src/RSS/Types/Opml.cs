namespace Bentley.RSS
{
    using System;
    using System.Collections.Generic;
    using System.Xml.Serialization;

    /// <summary>
    /// An OPML document: its head and the outlines of its body.
    /// </summary>
    public class Opml
    {
        [XmlAttribute("version")]
        public string Version = "1.1";

        [XmlElement("head")]
        public OpmlHead OpmlHead = new OpmlHead();

        [XmlArray("body")]
        [XmlArrayItem("outline")]
        public List<Outline> Outlines;
    }

    /// <summary>
    /// The subscribed feeds (RSSFeeds.xml in the data folder).
    /// </summary>
    [XmlRoot("opml")]
    public class SubscribedRSSFeeds : Opml
    {
    }

    /// <summary>
    /// The feeds offered for subscription (RssManifestSeed.xml in the seed folder).
    /// </summary>
    [XmlRoot("opml")]
    public class RSSManifestSeed : Opml
    {
    }

    /// <summary>
    /// The head of an OPML document.
    /// </summary>
    public class OpmlHead
    {
        [XmlElement("dateModified")]
        public DateTime ModifiedTime;
    }

    /// <summary>
    /// One feed of an OPML document, with the feeds grouped beneath it. Category and Region are
    /// comma-separated lists of codes; BuddiName, when given, is looked up through discovery
    /// before XmlUrl is used.
    /// </summary>
    public class Outline
    {
        [XmlAttribute("text")]
        public string Text;

        [XmlAttribute("xmlUrl")]
        public string XmlUrl;

        [XmlAttribute("buddiName")]
        public string BuddiName;

        [XmlAttribute("category")]
        public string Category;

        [XmlAttribute("region")]
        public string Region;

        [XmlAttribute("isAnnouncement")]
        public string IsAnnouncement;

        [XmlAttribute("dateCreated")]
        public DateTime DateCreated;

        [XmlElement("outline")]
        public List<Outline> Outlines = new List<Outline>();

        /// <summary>
        /// Copies the outline; with withChildren false the copy has no child outlines.
        /// </summary>
        public Outline Copy(bool withChildren)
        {
            Outline copy = (Outline)this.MemberwiseClone();
            copy.Outlines = new List<Outline>();
            if (withChildren)
            {
                foreach (Outline child in this.Outlines)
                {
                    copy.Outlines.Add(child.Copy(true));
                }
            }
            return copy;
        }
    }
}
