/*
 * Whether corners are stroked (2) or not (1). There is no zero member.
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeStrokeCornerOption
	{
		Stroke = 2,
		DoNotStroke = 1
	}
}
