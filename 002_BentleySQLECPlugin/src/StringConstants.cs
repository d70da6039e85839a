namespace Bentley.SQLECPlugin
{
    public static class StringConstants
    {
        /// <summary>
        /// Separator character for generating unique database provider IDs
        /// for identifying basic SQL connections
        /// </summary>
        public const char Separator = '#';
    }
}
