namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Ways to resolve a query error.
    /// </summary>
    internal enum QueryErrorResolution
        {
        /// <summary>
        /// The values are explicit, so cast or stored integers keep their meaning if members are
        /// reordered.
        /// </summary>
        RemoveQuery = 0,
        RemoveDependency = 1,
        }
    }
