using System;
namespace Bentley.EC.SchemaMapping
    {
    /// <summary>
    /// Delegate to get the best matching table/view name when you don't know exactly
    /// what the name is. This method will return an array of names but the usual one
    /// will be a array of size one where the table and pattern are resolved based on
    /// the backend pattern mapping.
    /// </summary>
    [CLSCompliant (false)]
    public delegate String[] GetActualTableNames (ECClassMap classMap, String tableName, String tablePattern);
    }
