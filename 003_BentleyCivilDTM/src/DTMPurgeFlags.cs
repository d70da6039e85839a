/*
 * Bit flags stored in a uint, meant to be combined with OR. For example, 0x1 | 0x2 gives 0x3,
 * which requests both purges.
 */
using System;

namespace Bentley.Civil.DTM {
	[Flags]
	public enum DTMPurgeFlags : uint
	{
		RemoveFeatureWithErrors = 0x2,
		RemoveDeletedFeatures = 0x1
	}
}
