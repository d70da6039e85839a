using System;

namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Delegate to resolve a table name with a given pattern/alias that was possibly
    /// entered by the user.
    /// </summary>
    [CLSCompliant (false)]
    public delegate String SubstituteTableName (ECClassMap classMap, String tableName, String tablePattern);
    }
