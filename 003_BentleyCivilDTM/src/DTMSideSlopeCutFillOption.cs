/*
 * Cut/fill limitation. CutAndFill is zero, so it is the default value.
 */
namespace Bentley.Civil.DTM {
	public enum DTMSideSlopeCutFillOption
	{
		FillOnly = 2,
		CutOnly = 1,
		CutAndFill = 0
	}
}
