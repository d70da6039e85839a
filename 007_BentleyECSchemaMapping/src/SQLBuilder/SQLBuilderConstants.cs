namespace Bentley.EC.SchemaMapping.SQLBuilder
    {
    /// <summary>The names a mapping gives, in its primary key generators map, to keys that need no named generator.</summary>
    public static class SQLBuilderConstants
        {
        /// <summary>The database makes the key (an identity or autoincrement column): nothing is generated.</summary>
        public const string PKIsGeneratedByDatabase = "Database";
        /// <summary>The provider's own GetNewPK makes the key (the plug-in above the SQL adapter).</summary>
        public const string PKIsGeneratedByUpperLayer = "UpperLayer";
        }
    }
