namespace Bentley.RSS
{
    /// <summary>
    /// Settings of the RSS reader.
    /// </summary>
    public interface IBentleyRSSSettingsProvider
    {
        /// <summary>
        /// Gets or sets whether the reader opens on load.
        /// </summary>
        bool OpenReaderOnLoad { get; set; }
    }
}
