/*
 * Offset direction choice: along the radial (1) or along the normal (2).
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeOffsetDefinition
	{
		AlongNormalDirection = 2,
		AlongRadialDirection = 1
	}
}
