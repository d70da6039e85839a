/*
 * Side-slope direction. LeftAndRight (3) equals Left | Right numerically, although the enum is not
 * marked Flags.
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeDirection
	{
		LeftAndRight = 3,
		Left = 2,
		Right = 1
	}
}
