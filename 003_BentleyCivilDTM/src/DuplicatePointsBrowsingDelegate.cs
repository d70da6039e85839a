/*
 * Callback that receives an XY location, the duplicate-point errors found there and a caller
 * object.
 */
using System.Runtime.InteropServices;

namespace Bentley.Civil.DTM {
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool DuplicatePointsBrowsingDelegate(double X, double Y, DTMDuplicatePointError[] dupErrors, object userP);
}
