/*
 * Filter strength: Fine (1) or Coarse (2). There is no zero member.
 */
namespace Bentley.Civil.DTM {
	public enum FilterOption
	{
		Coarse = 2,
		Fine = 1
	}
}
