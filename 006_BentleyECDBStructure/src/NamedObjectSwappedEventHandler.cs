/*
 * Handler signature for events that report two named objects that were swapped.
 */
using System;

namespace Bentley.EC.DBStructure
{
    [CLSCompliant(false)]
    public delegate void NamedObjectSwappedEventHandler(object sender, NamedObjectSwappedEventArgs args);
}
