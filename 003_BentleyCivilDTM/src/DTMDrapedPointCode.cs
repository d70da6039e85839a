/*
 * Codes for where a draped point falls. External is zero, so a default value reads as External.
 */
namespace Bentley.Civil.DTM {
	public enum DTMDrapedPointCode
	{
		PointOrSide = 3,
		Triangle = 1,
		External = 0,
		Void = 2
	}
}
