/*
 * Callback that receives a major flag and a segment's start and end points. Both the flag and the
 * return value marshal as single bytes.
 */
using System.Runtime.InteropServices;
using Bentley.Geometry;

namespace Bentley.Civil.DTM {
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool SlopeIndicatorsBrowsingDelegate([MarshalAs(UnmanagedType.U1)] bool major, DPoint3d startPoint, DPoint3d endPoint, object oArg);
}
