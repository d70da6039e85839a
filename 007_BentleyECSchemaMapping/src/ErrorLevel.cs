namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Error Levels
    /// </summary>
    public enum ErrorLevel: int
        {
        /// <summary>
        /// Database level
        /// </summary>
        Database = 0,
        /// <summary>
        /// Table level
        /// </summary>
        Table = 1,
        /// <summary>
        /// Column Level
        /// </summary>
        Column = 2,
        }
    }
