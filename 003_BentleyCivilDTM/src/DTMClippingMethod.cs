/*
 * Two clipping choices. Internal is zero, so it is the enum's default value.
 */
namespace Bentley.Civil.DTM {
	public enum DTMClippingMethod
	{
		External = 1,
		Internal = 0
	}
}
