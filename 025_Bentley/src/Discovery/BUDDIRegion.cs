namespace Bentley.Discovery
{
    /// <summary>
    /// A region offered by the discovery service: its name and its region code.
    /// </summary>
    public class BUDDIRegion
    {
        public string DisplayName { get; set; }

        public int Id { get; set; }
    }
}
