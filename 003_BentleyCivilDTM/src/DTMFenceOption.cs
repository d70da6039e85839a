/*
 * Fence selection modes numbered 1 to 3. Zero is unnamed, so a default value matches no member.
 */
namespace Bentley.Civil.DTM {
	public enum DTMFenceOption
	{
		External = 3,
		Overlap = 2,
		Internal = 1
	}
}
