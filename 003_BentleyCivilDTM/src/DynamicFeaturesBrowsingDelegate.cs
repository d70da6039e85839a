/*
 * Callback that receives a dynamic feature type code, its points and a caller argument, and
 * returns a bool marshaled as one byte.
 */
using System.Runtime.InteropServices;
using Bentley.Geometry;

namespace Bentley.Civil.DTM {
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool DynamicFeaturesBrowsingDelegate(DTMDynamicFeatureType featureType, DPoint3d[] tPoint, object oArg);
}
