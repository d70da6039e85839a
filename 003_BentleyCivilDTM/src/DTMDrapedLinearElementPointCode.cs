/*
 * Codes for where a draped point lies. External is zero and therefore the default, and Void sits
 * at 4 between the other values.
 */
namespace Bentley.Civil.DTM {
	public enum DTMDrapedLinearElementPointCode
	{
		TriangleEdge = 6,
		TrianglePoint = 5,
		BreakTriangle = 3,
		BreakLine = 2,
		Triangle = 1,
		External = 0,
		Void = 4
	}
}
