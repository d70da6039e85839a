/*
 * Gives names to integer image list positions, so callers can use these constants instead of
 * literal indices; the struct holds no instance data.
 */
namespace Bentley.ECExchangeApplication.Controls
    {
    /// <summary>
    /// Image list indices.
    /// </summary>
    internal struct ImageIndex
        {
        public const int ConnectionInfoField = 11;
        public const int CreationProperty = 19;
        public const int Query = 16;
        public const int RecursiveQuery = 17;
        public const int Definition = 1;
        }
    }
