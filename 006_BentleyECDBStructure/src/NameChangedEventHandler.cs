/*
 * Handler signatures for name-change events, one general and one specific to tables.
 */
using System;

namespace Bentley.EC.DBStructure
{
    [CLSCompliant(false)]
    public delegate void NameChangedEventHandler(object sender, NameChangedEventArgs args);

    [CLSCompliant(false)]
    public delegate void TableEventHandler(object sender, TableEventArgs args);
}
