namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// A list of items that has a Count property
    /// </summary>
    public interface ICountable
    {
        /// <summary>
        /// The number of items in this list.
        /// </summary>
        int Count { get; }
    }
}
