/*
 * Defines a callback type with the same signature as IStatusUpdate.StatusUpdated: an integer
 * status and a message.
 */
using System;

namespace Zaldarix
{
	public delegate void StatusUpdatedEventHandler(int status, String msg);

}
