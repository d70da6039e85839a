/*
 * Handler signature for events that carry a single named database object.
 */
using System;

namespace Bentley.EC.DBStructure
{
    [CLSCompliant(false)]
	public delegate void NamedObjectEventHandler(object sender, NamedObjectEventArgs args);
}
