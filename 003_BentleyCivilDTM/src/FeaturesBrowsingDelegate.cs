/*
 * Obsolete, editor-hidden callback with the same parameters as LinearFeaturesBrowsingDelegate.
 * Because the two are distinct delegate types, an instance of one cannot be passed as the other
 * without wrapping.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using Bentley.Geometry;

namespace Bentley.Civil.DTM {
	[Obsolete("Use LinearFeaturesBrowsingDelegate")]
	[EditorBrowsable(EditorBrowsableState.Never)]
	[return: MarshalAs(UnmanagedType.U1)]
	public delegate bool FeaturesBrowsingDelegate(DTMFeatureInfo featureInfo, DPoint3d[] tPoint, object oArg);
}
