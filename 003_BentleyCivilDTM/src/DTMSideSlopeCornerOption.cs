/*
 * Corner treatment for side slopes: Rounded (1) or Square (2).
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeCornerOption
	{
		Square = 2,
		Rounded = 1
	}
}
