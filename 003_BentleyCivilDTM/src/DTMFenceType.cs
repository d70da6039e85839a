/*
 * Fence kinds Block (1) and Shape (2), with no zero member.
 */
namespace Bentley.Civil.DTM {
	public enum DTMFenceType
	{
		Shape = 2,
		Block = 1
	}
}
