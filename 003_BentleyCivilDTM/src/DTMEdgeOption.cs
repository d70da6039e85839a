/*
 * Edge removal choices numbered 1 to 3. No member has the value zero.
 */
namespace Bentley.Civil.DTM {
	public enum DTMEdgeOption
	{
		RemoveMaxSide = 3,
		RemoveSliver = 2,
		NoRemove = 1
	}
}
