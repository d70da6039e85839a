/*
 * Feature type codes. The obsolete, editor-hidden GroupSpot and RandomSpot reuse values 1 and 0,
 * so they compare equal to PointFeature and Point, and formatting either value may print either
 * name.
 */
using System;
using System.ComponentModel;

namespace Bentley.Civil.DTM {
	public enum DTMFeatureType
	{
		[Obsolete("Use PointFeature")]
		[EditorBrowsable(EditorBrowsableState.Never)]
		GroupSpot = 1,
		[EditorBrowsable(EditorBrowsableState.Never)]
		[Obsolete("Use Point")]
		RandomSpot = 0,
		SlopeToe = 220,
		HoleLine = 32,
		VoidLine = 30,
		DrapeHull = 28,
		Hull = 23,
		Hole = 22,
		Island = 21,
		BreakVoid = 25,
		SoftBreakline = 11,
		Breakline = 10,
		PointFeature = 1,
		HullLine = 24,
		Void = 20,
		Region = 431,
		GraphicBreak = 13,
		DrapeVoid = 26,
		Contour = 14,
		Point = 0
	}
}
