/*
 * Numeric codes for dynamic feature kinds. The values are sparse (4 to 440) and none is zero, so
 * default(DTMDynamicFeatureType) matches no named member.
 */
namespace Bentley.Civil.DTM {
	public enum DTMDynamicFeatureType
	{
		TriangleVertex = 15,
		TriangleEdge = 102,
		TriangleInfo = 4,
		Triangle = 101,
		GradeSlope = 440,
		Theme = 210,
		InvisibleLine = 421,
		VisibleLine = 420,
		InvisiblePoint = 416,
		VisiblePoint = 415,
		PondIsland = 409,
		Pond = 408,
		Catchment = 406,
		AscentTrace = 405,
		DescentTrace = 404,
		RidgeLine = 403,
		SumpLine = 402,
		HighPoint = 401,
		LowPoint = 400,
		Contour = 110
	}
}
