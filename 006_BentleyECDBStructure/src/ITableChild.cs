using System;

namespace Bentley.EC.DBStructure
{
    /// <summary>
    /// An interface representing an object that is a child of a Table.
    /// </summary>
    [System.CLSCompliant(false)]
    public interface ITableChild
    {
        /// <summary>
        /// Gets the Table containing this instance.
        /// </summary>
        Table Table{get;}
    }
}
