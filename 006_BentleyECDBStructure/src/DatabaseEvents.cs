using System;
using System.Drawing.Design;
using System.Data.Common;
using System.Resources;

namespace Bentley.EC.DBStructure
{
#region Delegates

    /// <summary>
    /// What happened to the database.
    /// </summary>
    [System.CLSCompliant(false)]
    public delegate void DatabaseEventHandler(object sender, DatabaseEventArgs args);
    /// <summary>
    /// What happened to the foreign key.
    /// </summary>
    [System.CLSCompliant(false)]
    public delegate void ForeignKeyEventHandler(object sender, ForeignKeyEventArgs args);
    /// <summary>
    /// What happened to the index
    /// </summary>
    [System.CLSCompliant(false)]
    public delegate void IndexEventHandler(object sender, IndexEventArgs args);
    /// <summary>
    /// What happened to the column.
    /// </summary>
    [System.CLSCompliant(false)]
    public delegate void ColumnEventHandler(object sender, ColumnEventArgs args);

#endregion Delegates

#region ForeignKeyRule Enum

/// <summary>
/// What happens to the foreign key's column if these events occur.
/// </summary>
/// <seealso cref="ForeignKey"/>
public enum ForeignKeyRule
{
    /// <summary>
    ///  Prevents the target row from being deleted or updated.
    /// </summary>
    RESTRICT,

    /// <summary>
    /// Deletes or updates the rows of table B with the same value as the updated or deleted rows of table A.
    /// If an ON DELETE CASCADE is specified, then an deletion may result in the recursive execution of any
    /// ON DELETE or ON UPDATE actions for tables referencing table B.
    /// </summary>
    CASCADE,

    /// <summary>
    /// Resets to null the rows of table B with the same value as the updated or deleted rows of table A.
    /// </summary>
    SET_NULL,
}

#endregion ForeignKeyRule Enum

}
