/*
 * Callback signature that receives one crossing-feature error and a caller object, and returns a
 * bool marshaled as one byte.
 */
using System.Runtime.InteropServices;

namespace Bentley.Civil.DTM {
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool CrossingFeaturesBrowsingDelegate(DTMCrossingFeatureError crossError, object userP);
}
